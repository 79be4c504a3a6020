using System.Windows;
using System.Windows.Controls;
using DocuFreezer.Stubs;
using DocuFreezer.Writers;
using Utils;
using Utils.LicModel;
using Utils.Logging;

using static System.Configuration.ConfigurationManager;

using static FCUtils.FC;
using System.States;
using System.Models;

namespace DocuFreezer.Adapter
{
  public class RequestIssuer : Window, EventIssuer, System.Windows.Markup.IComponentConnector
  {
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public EventIssuer ShowAsWizardPage()
    {
      return null;
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public RequestIssuer(Window config)
    {
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private void FindSingleton(object asset, System.Windows.RoutedEventArgs cont)
    {
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private void QuerySingleton(object info, System.Windows.RoutedEventArgs cont)
    {
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    [System.CodeDom.Compiler.GeneratedCode("PresentationBuildTasks", "10.0.14.0")]
    [System.Diagnostics.DebuggerNonUserCode()]
    public void InitializeComponent()
    {
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    [System.Diagnostics.DebuggerNonUserCode()]
    [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
    [System.CodeDom.Compiler.GeneratedCode("PresentationBuildTasks", "10.0.14.0")]
    void System.Windows.Markup.IComponentConnector.Connect(int param_high, object col)
    {
    }

    static RequestIssuer()
    {
      AdapterInfoModel.RunMapper();
    }

    private EventIssuer _FilterIssuer;

    internal TextBlock Text_txt;
    internal RadioButton GetActivationCodeAutomatically_rbt;
    internal RadioButton EnterCodeManually_rbt;
    internal Button Next_btn;
    internal Button Back_btn;

    bool _ParamIssuer = false;
  }
}
