using System;
using System.Collections.ObjectModel;
using System.Diagnostics;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

using Utils;
using Utils.Styles;
using Utils.AppsInfo;
using FCUtils;

namespace System.States
{
  public class CreatorIssuerState : Window, System.Windows.Markup.IComponentConnector
  {
    #region ConfigurationWriterAdapter (Element of gridListView control)
    public class ConfigurationWriterAdapter
    {
      [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
      public ConfigurationWriterAdapter(String res)
      {
        serializerInfo = res;
        m_ComposerInfo = null;
      }

      [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
      public ConfigurationWriterAdapter(AppItemInfo appItem)
      {
        serializerInfo = appItem.Name;

        if (appItem.Exts != null)
        {
          m_ComposerInfo = appItem.Exts.Replace(',', ' ').ToUpper();
        }
      }

      static ConfigurationWriterAdapter()
      {
        System.Models.AdapterInfoModel.RunMapper();
      }

      public String Name
      {
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        get { return null; }
      }

      public String Exts
      {
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        get { return null; }
      }

      public SolidColorBrush ForeColor
      {
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        get
        {
          return null;
        }
      }

      public ImageSource FileIconImagePath
      {
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        get
        {
          return null;
        }
      }
      bool m_CandidateInfo = false;

      #region Data members
      String serializerInfo;
      String iteratorInfo = null;
      String m_ComposerInfo = null;
      #endregion
    }
    #endregion //ConfigurationWriterAdapter (Element of gridListView control)

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public CreatorIssuerState()
    {
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private void CloneSingleton(object setup, System.Windows.RoutedEventArgs visitor)
    {
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private void ResolveSingleton(object i, System.Windows.Navigation.RequestNavigateEventArgs attr)
    {
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private void ReflectSingleton(object spec, System.Windows.RoutedEventArgs connection)
    {
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private void ViewSingleton(object ident, System.Windows.RoutedEventArgs ivk)
    {
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private void ConnectSingleton(object value, System.Windows.RoutedEventArgs cfg)
    {
    }

    private bool _QueueIssuer;

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private void MoveSingleton(object init, System.Windows.RoutedEventArgs b)
    {
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private void CalcSingleton(object asset, System.Windows.RoutedEventArgs ivk)
    {
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    [System.Diagnostics.DebuggerNonUserCode]
    [System.CodeDom.Compiler.GeneratedCode("PresentationBuildTasks", "10.0.14.0")]
    public void InitializeComponent()
    {
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    [System.CodeDom.Compiler.GeneratedCode("PresentationBuildTasks", "10.0.14.0")]
    [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
    [System.Diagnostics.DebuggerNonUserCode]
    void System.Windows.Markup.IComponentConnector.Connect(int row_key, object connection)
    {
    }

    static CreatorIssuerState()
    {
      System.Models.AdapterInfoModel.RunMapper();
    }

    ObservableCollection<ConfigurationWriterAdapter> _RecordIssuer = new ObservableCollection<ConfigurationWriterAdapter>();
    ValueIssuerState _IdentifierIssuer = (ValueIssuerState)Application.Current;

    internal Grid ClientGrid;
    internal TextBlock AppName_txt;
    internal TextBlock BuiltText_txt;
    internal TextBlock Copyright_txt;
    internal TextBlock License_txt;
    internal TextBlock Serial_txt;
    internal Button OrderCommercialVersionNow_btn;
    internal TextBlock GlobalCounterOk_txt;
    internal ListView AppList;
    internal Button Ok_btn;
    internal Button ThirdPartyComponents_btn;
  }
}
