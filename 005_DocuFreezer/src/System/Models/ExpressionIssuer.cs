using System.Configuration;
using System.Diagnostics;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Navigation;
using static System.Configuration.ConfigurationManager;

using DocuFreezer.Consumers;
using DocuFreezer.Stubs;
using DocuFreezer.Producers;
using DocuFreezer.Properties;
using DocuFreezer.Behaviors;

using DocuFreezer.Writers;
using System.Exporters;
using System.States;
using System.Models;

using FCUtils;
using Utils.Styles;
using static FCUtils.FC;

namespace System.Models
{
  public class ExpressionIssuer : Window, EventIssuer, System.Windows.Markup.IComponentConnector
  {
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public EventIssuer ShowAsWizardPage()
    {
      return null;
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public ExpressionIssuer(Window spec)
    {
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private void SearchSingleton(object ident, System.Windows.RoutedEventArgs ord)
    {
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private void LogoutSingleton(object reference, System.Windows.RoutedEventArgs b)
    {
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private void PatchSingleton(object instance, System.Windows.RoutedEventArgs map)
    {
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private void ComputeSingleton(object param, System.Windows.Navigation.RequestNavigateEventArgs map)
    {
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public bool? VisitSingleton()
    {
      return _3rdPart_Object;
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private bool CountSingleton()
    {
      return true;
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private void ConcatSingleton(object setup, System.Windows.Controls.TextChangedEventArgs cust)
    {
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private void InstantiateSingleton(object reference, System.Windows.RoutedEventArgs token)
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
    void System.Windows.Markup.IComponentConnector.Connect(int insertSETUPAt, object visitor)
    {
    }

    readonly private Exporters.Val m_ConfigurationIssuer;
    private EventIssuer m_ProcessIssuer;
    private bool? _3rdPart_Object;

    internal TextBlock Text_txt;
    internal TextBox SerialNumber_edt;
    internal TextBox AuthenticationNumber_edt;
    internal TextBox ActivationCode_edt;
    internal Button Next_btn;
    internal Button Back_btn;

    static ExpressionIssuer()
    {
      AdapterInfoModel.RunMapper();
    }

    bool mappingIssuer = false;
  }
}
