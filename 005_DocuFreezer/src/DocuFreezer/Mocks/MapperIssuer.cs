using System.Windows;
using System.Windows.Controls;
using System.States;
using DocuFreezer.Stubs;
using DocuFreezer.Writers;
using System.Exporters;
using Utils.Styles;
using System.Models;

using static FCUtils.FC;

namespace DocuFreezer.Mocks
{
  public class MapperIssuer : Window, EventIssuer, System.Windows.Markup.IComponentConnector
  {
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public EventIssuer ShowAsWizardPage()
    {
      return null;
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public MapperIssuer(Window reference)
    {
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private void SetupSingleton(object setup, System.Windows.RoutedEventArgs attr)
    {
    }

    private bool? _ParamIssuer;
    private EventIssuer fieldIssuer;

    internal TextBlock Text_txt;
    internal Button Finish_btn;
    internal Button Back_btn;

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public bool? NewSingleton()
    {
      return _ParamIssuer;
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    [System.CodeDom.Compiler.GeneratedCode("PresentationBuildTasks", "10.0.14.0")]
    [System.Diagnostics.DebuggerNonUserCode()]
    public void InitializeComponent()
    {
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    [System.CodeDom.Compiler.GeneratedCode("PresentationBuildTasks", "10.0.14.0")]
    [System.Diagnostics.DebuggerNonUserCode()]
    [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
    void System.Windows.Markup.IComponentConnector.Connect(int remove_TASKAt, object pol)
    {
    }

    static MapperIssuer()
    {
      AdapterInfoModel.RunMapper();
    }

    bool tokenizerIssuer = false;
  }
}
