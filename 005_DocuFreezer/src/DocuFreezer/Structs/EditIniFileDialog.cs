/*
 * A dialog edits one file on disk as plain text in the RichTextBox Text_edt. It loads the file
 * when the window is loaded and writes the text back as UTF-8 on OK. A find-and-replace window
 * from FindReplaceMgr is opened with Ctrl+F and kept against the dialog's right edge as the window
 * moves or resizes. Callers read GetSaved to learn whether the file was written.
 */
using System;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using DocuFreezer.Database;
using DocuFreezer.Visitors;

namespace DocuFreezer.Structs
{
  /// <summary>
  /// Interaction logic for EditIniFileDialog.xaml
  /// </summary>
  public partial class EditIniFileDialog : Window
  {
    string m_FilePath;
    bool _Saved;

    public EditIniFileDialog(string filePath)
    {
      m_FilePath = filePath;

      // The font is set in code only when this dialog is the application's main window.
      if (this == Application.Current.MainWindow)
      {
        FontSize = 12;
        FontFamily = new System.Windows.Media.FontFamily("Segoe UI");
      }

      InitializeComponent();

      // This setup follows InitializeComponent because Text_edt exists only after it; the Find
      // command is routed to Find_Executed.
      _FindReplace.ShowSearchIn = false;
      _FindReplace.OwnerWindow = this;
      _FindReplace.CurrentEditor = new RichTextBoxAdapter(Text_edt);
      CommandBindings.Add(new CommandBinding(ApplicationCommands.Find, Find_Executed));
      CommandBindings.Add(_FindReplace.FindNextBinding());
      CommandBindings.Add(_FindReplace.ReplaceBinding());
    }

    void Window_Loaded(object sender, RoutedEventArgs e)
    {
      string text = "";
      try
      {
        // A missing or unreadable file is ignored and leaves the editor empty, so OK would then
        // write an empty file at that path.
        text = File.ReadAllText(m_FilePath);
      }
      catch
      {
      }
      Text_edt.AppendText(text);
    }

    void Window_SizeChanged(object sender, SizeChangedEventArgs e)
    {
      UpdateSearchWindowPosition();
    }

    void Window_LocationChanged(object sender, EventArgs e)
    {
      UpdateSearchWindowPosition();
    }

    void UpdateSearchWindowPosition()
    {
      // Places the search window flush with this window's right edge, for example Left 100 and
      // Width 600 give 700.
      _FindReplace.WindowLeft = Left + Width;
      _FindReplace.WindowTop = Top;
    }

    void Ok_btn_Click(object sender, RoutedEventArgs e)
    {
      try
      {
        var tr = new System.Windows.Documents.TextRange(
            Text_edt.Document.ContentStart,
            Text_edt.Document.ContentEnd
        );
        // A write error keeps the dialog open and Saved false, as nothing reached disk.
        File.WriteAllText(m_FilePath, tr.Text, System.Text.Encoding.UTF8);
      }
      catch
      {
        return;
      }
      // DialogResult can only be set on a window opened with ShowDialog, so the main window skips
      // it.
      if (this != Application.Current.MainWindow)
      {
        DialogResult = true;
      }
      SetSaved(true);
      Close();
    }

    [System.Runtime.CompilerServices.SpecialName]
    public bool GetSaved()
    {
      return _Saved;
    }
    [System.Runtime.CompilerServices.SpecialName]
    public void SetSaved(bool value)
    {
      _Saved = value;
    }

    /// <summary>
    /// The field initializer runs before the constructor body, so the manager already exists when
    /// the constructor configures it.
    /// </summary>
    public FindReplaceMgr _FindReplace = new FindReplaceMgr();

    void Cancel_btn_Click(object sender, RoutedEventArgs e)
    {
      Close();
    }

    void Find_Executed(object sender, ExecutedRoutedEventArgs e)
    {
      // The position is refreshed first so the search window opens beside the dialog.
      UpdateSearchWindowPosition();
      _FindReplace.ShowAsFind();
    }
  }
}
