using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

using Utils.Styles;
using Utils;

using Utils.Logging;
using Utils.LicModel;

using DocuFreezer.Consumers;
using DocuFreezer.Mocks;
using System.Exporters;
using DocuFreezer.Writers;
using System.States;
using System.Models;
using FCUtils;
using static FCUtils.FC;

namespace System.Producers
{
  public class ReponseSingletonProducer : Window, EventIssuer, System.Windows.Markup.IComponentConnector
  {
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public EventIssuer ShowAsWizardPage()
    {
      return null;
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public ReponseSingletonProducer(Window asset)
    {
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private void IncludeSingleton(object spec, System.Windows.RoutedEventArgs connection)
    {
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private void ValidateSingleton()
    {
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private void DeleteSingleton(object asset, System.Windows.RoutedEventArgs b)
    {
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private void CompareSingleton(object v, System.Windows.RoutedEventArgs ivk)
    {
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private void DestroySingleton(object v, System.Windows.RoutedEventArgs b)
    {
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private void AwakeSingleton()
    {
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private void RemoveSingleton(string first)
    {
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private void UpdateSingleton(DocuFreezer.Stubs.RegMockStub.CachingHint item)
    {
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private void AddSingleton(object first, System.Windows.RoutedEventArgs map)
    {
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    [System.CodeDom.Compiler.GeneratedCode("PresentationBuildTasks", "10.0.14.0")]
    [System.Diagnostics.DebuggerNonUserCode]
    public void InitializeComponent()
    {
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
    [System.Diagnostics.DebuggerNonUserCode]
    [System.CodeDom.Compiler.GeneratedCode("PresentationBuildTasks", "10.0.14.0")]
    void System.Windows.Markup.IComponentConnector.Connect(int valueend, object attr)
    {
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private void DisableSingleton()
    {
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private void PrepareSingleton()
    {
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private void FlushSingleton()
    {
    }

    readonly private Exporters.Val mockIssuer;

    EventIssuer m_PropertyIssuer = null;

    internal Grid RightPanel_grd;
    internal TextBlock Text_txt;
    internal ProgressBar Progress_prg;
    internal TextBlock Status_txt;
    internal Grid ActivateByWebForm_grd;
    internal TextBlock Advice_txt;
    internal Button GotoManuallyActivation_btn;
    internal Button Next_btn;
    internal Button Back_btn;

    static ReponseSingletonProducer()
    {
      AdapterInfoModel.RunMapper();
    }

    bool m_WriterIssuer = false;
  }
}
