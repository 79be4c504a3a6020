/*
 * A settings dialog edits a settings list in the property grid Pg_pg and lets the user restore a
 * second list of defaults. Loading is put off until the window is idle, and any exception while
 * loading marks the dialog Failed and closes it. OK records Accepted before closing. Callers then
 * check GetAccepted or Failed and read the edited values with ToIniFile.
 */
using System;
using System.Windows;
using Utils.Localization;
using Utils;
using System.Diagnostics;
using Utils.Controls;
using System.Windows.Controls;

namespace DocuFreezer.Pages
{
  /// <summary>
  /// Interaction logic for EditIniSetting.xaml
  /// </summary>
  public partial class EditIniSetting : Window
  {
    PropertyItemList _settings;
    PropertyItemList _defaults;

    public EditIniSetting(PropertyItemList config, PropertyItemList defaults)
    {
      _settings = config;
      _defaults = defaults;

      // The font is set in code only when this dialog is itself the application's main window.
      if (this == Application.Current.MainWindow)
      {
        FontSize = 12;
        FontFamily = new System.Windows.Media.FontFamily("Segoe UI");
      }

      InitializeComponent();
    }

    bool _accepted;
    bool _failed;
    string _supportLink;

    /// <summary>
    /// Builds the result from the grid's current values, so edits and a reset to defaults both show
    /// up here.
    /// </summary>
    public IniFile ToIniFile()
    {
      var iniFile = new IniFile();
      Pg_pg.ToIni(iniFile);
      return iniFile;
    }

    void Window_Loaded(object sender, RoutedEventArgs e)
    {
      // ContextIdle lets the window finish layout and show its busy indicator before the possibly
      // slow grid fill starts.
      this.Dispatcher.BeginInvoke(new Action(LoadPropertiesDeferred), System.Windows.Threading.DispatcherPriority.ContextIdle);
    }

    void LoadProperties()
    {
      try
      {
        Pg_pg.FromList(_settings);
      }
      catch
      {
        // Closing is queued, not done at once, so it runs after the current loading work has
        // finished.
        Failed = true;
        this.Dispatcher.BeginInvoke(new Action(CloseDeferred), System.Windows.Threading.DispatcherPriority.ContextIdle);
      }
      finally
      {
        // The busy indicator is hidden whether loading succeeded or failed.
        BusyIndicator_prg.Visibility = Visibility.Hidden;
      }
    }

    [System.Runtime.CompilerServices.SpecialName]
    public bool GetAccepted()
    {
      return _accepted;
    }
    [System.Runtime.CompilerServices.SpecialName]
    void SetAccepted(bool value)
    {
      _accepted = value;
    }
    public bool Failed
    {
      get
      {
        return _failed;
      }
      private set
      {
        _failed = value;
      }
    }
    [System.Runtime.CompilerServices.SpecialName]
    public string GetSupportLink()
    {
      return _supportLink;
    }
    [System.Runtime.CompilerServices.SpecialName]
    public void SetSupportLink(string value)
    {
      _supportLink = value;
    }

    void Ok_btn_Click(object sender, RoutedEventArgs e)
    {
      // Setting DialogResult works only on a window opened with ShowDialog, so it is skipped for
      // the main window; Accepted is set in both cases.
      if (this != Application.Current.MainWindow)
      {
        DialogResult = true;
      }
      SetAccepted(true);
      Close();
    }

    private void Cancel_btn_Click(object sender, RoutedEventArgs e)
    {
      // Closing this way leaves Accepted false.
      Close();
    }

    void ResetToDefault_btn_Click(object sender, RoutedEventArgs e)
    {
      if (MessageBoxResult.Yes == MessageBox.Show(this, T._("All settings will be set to default.\nClick \"Yes\" to proceed."), "Warning", MessageBoxButton.YesNo, MessageBoxImage.Warning))
      {
        // Only the grid is refilled; _settings is not touched by this code.
        Pg_pg.FromList(_defaults);
      }
    }

    private void ContactSupport_btn_Click(object sender, RoutedEventArgs e)
    {
      // Does nothing when no support link has been set.
      if (!GetSupportLink().IsNullOrEmpty())
      {
        Process.Start(GetSupportLink());
      }
    }

    private void LoadPropertiesDeferred()
    {
      LoadProperties();
    }

    private void CloseDeferred()
    {
      Close();
    }
  }
}
