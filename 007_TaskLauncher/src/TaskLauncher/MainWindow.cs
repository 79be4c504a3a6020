using System;
using System.Collections.Generic;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Interop;
using System.Windows.Media;
using System.Windows.Threading;
using Utils;

namespace TaskLauncher
{
	/// <summary>
	/// The program's window: a console (TLConsole) over a command line and a status line. It hands
	/// TLCore its handle and message hook once the handle exists, runs typed commands through
	/// TLCore.RunCmd and cleans up when it closes. Started by an owner it may stay hidden
	/// (ShowInvisible): the handle still exists and receives the owner's messages.
	/// </summary>
	internal class MainWindow : Window, ITLApp
	{
		readonly TLCore tlc = TLCore.Instance;
		readonly TLConsole console;
		readonly TextBox cmdLine = new TextBox { FontFamily = new FontFamily("Consolas") };
		readonly TextBlock buildInfo = new TextBlock { Margin = new Thickness(4, 2, 4, 2) };
		readonly List<string> history = new List<string>();
		int historyPos;
		readonly string settingsPath = LongPath.CombineTwo(LongPath.CombineTwo(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), TLCore.AppName), "Window.ini");

		public MainWindow()
		{
			Title = TLCore.AppName;
			Width = 800;
			Height = 500;
			var box = new RichTextBox
			{
				IsReadOnly = true,
				Background = Brushes.Black,
				FontFamily = new FontFamily("Consolas"),
				VerticalScrollBarVisibility = ScrollBarVisibility.Auto,
				Document = new FlowDocument { PagePadding = new Thickness(2) },
			};
			console = new TLConsole(box);
			var panel = new DockPanel();
			DockPanel.SetDock(buildInfo, Dock.Bottom);
			DockPanel.SetDock(cmdLine, Dock.Bottom);
			panel.Children.Add(buildInfo);
			panel.Children.Add(cmdLine);
			panel.Children.Add(box);
			Content = panel;
			cmdLine.KeyDown += CmdLine_KeyDown;
		}

		/// <summary>Restores the saved position and size.</summary>
		internal void LoadGUISettings()
		{
			var ini = IniFile.FromFile(settingsPath);
			if (ini == null)
				return;
			Left = ini.GetInt("Window", "Left", (int)Left);
			Top = ini.GetInt("Window", "Top", (int)Top);
			Width = ini.GetInt("Window", "Width", (int)Width);
			Height = ini.GetInt("Window", "Height", (int)Height);
		}

		void SaveGUISettings()
		{
			var ini = new IniFile();
			ini.SetInt("Window", "Left", (int)RestoreBounds.Left);
			ini.SetInt("Window", "Top", (int)RestoreBounds.Top);
			ini.SetInt("Window", "Width", (int)RestoreBounds.Width);
			ini.SetInt("Window", "Height", (int)RestoreBounds.Height);
			FSExtensions.TryCreateDirectory(LongPath.GetParentDirectory(settingsPath));
			ini.SaveToFile(settingsPath);
		}

		/// <summary>Creates the window's handle without showing it.</summary>
		internal void ShowInvisible()
		{
			new WindowInteropHelper(this).EnsureHandle();
		}

		protected override void OnSourceInitialized(EventArgs e)
		{
			base.OnSourceInitialized(e);
			tlc.Startup(this, console);
			tlc.SetupMainWindow();
		}

		protected override void OnClosing(System.ComponentModel.CancelEventArgs e)
		{
			SaveGUISettings();
			base.OnClosing(e);
		}

		protected override void OnClosed(EventArgs e)
		{
			tlc.Cleanup();
			base.OnClosed(e);
			Application.Current.Shutdown();
		}

		void CmdLine_KeyDown(object sender, KeyEventArgs e)
		{
			switch (e.Key)
			{
			case Key.Enter:
				var cmd = cmdLine.Text.Trim();
				cmdLine.Clear();
				if (cmd.IsEmpty())
					return;
				history.Add(cmd);
				historyPos = history.Count;
				console.Print("> " + cmd + "\n", 0xFF000000, 0xFFFFFFFF);
				tlc.RunCmd(cmd);
				break;
			case Key.Up:
			case Key.Down:
				if (history.Count == 0)
					return;
				historyPos = Math.Max(0, Math.Min(history.Count - 1, historyPos + (e.Key == Key.Up ? -1 : 1)));
				cmdLine.Text = history[historyPos];
				cmdLine.CaretIndex = cmdLine.Text.Length;
				break;
			}
		}

		#region ITLApp
		public IntPtr QueueWindowHWND => new WindowInteropHelper(this).EnsureHandle();
		public bool IsMainWindowVisible => IsVisible;

		public void AddWndProcHook(TLWndProc hook)
		{
			HwndSource.FromHwnd(QueueWindowHWND).AddHook((IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam, ref bool handled) => hook(hwnd, msg, wParam, lParam, ref handled));
		}

		public void BeginInvokeMethod(Action action) => Dispatcher.BeginInvoke(action);

		public void ForceRefreshUI()
		{
			// Runs the dispatcher's queued work down to background priority, so the console repaints.
			Dispatcher.Invoke(DispatcherPriority.Background, new Action(() => { }));
		}

		public void ShowApp()
		{
			ShowInTaskbar = true;
			Show();
			Activate();
		}

		public void HideApp() => Hide();
		public void QuitApp() => Close();
		public void SetMainWindowTitle(string title) => Title = title;
		public void SetBuildInfoText(string text) => buildInfo.Text = text;
		#endregion
	}

	/// <summary>
	/// TLCore's console in the window: each Print adds a coloured run. A position is a count of
	/// characters from the start, which CR and ClearTextFromPos cut back to.
	/// </summary>
	internal class TLConsole : ConsoleBase
	{
		readonly RichTextBox box;
		readonly Paragraph para = new Paragraph();
		int length;
		bool returnToLineStart;

		public TLConsole(RichTextBox box)
		{
			this.box = box;
			box.Document.Blocks.Add(para);
		}

		static SolidColorBrush Brush(uint argb) => new SolidColorBrush(Color.FromArgb((byte)(argb >> 24), (byte)(argb >> 16), (byte)(argb >> 8), (byte)argb));

		public override void Print(string text, uint back = 0xFFFFFFFFu, uint fore = 0xFF000000u)
		{
			if (text.IsNullOrEmpty())
				return;
			if (returnToLineStart)
			{
				returnToLineStart = false;
				var all = new TextRange(para.ContentStart, para.ContentEnd).Text;
				ClearTextFromPos(all.LastIndexOf('\n') + 1);
			}
			para.Inlines.Add(new Run(text) { Background = Brush(back), Foreground = Brush(fore) });
			length += text.Length;
			box.ScrollToEnd();
		}

		public override void Cls()
		{
			para.Inlines.Clear();
			length = 0;
		}

		/// <summary>The next Print replaces the current line.</summary>
		public override void CR() => returnToLineStart = true;

		public override int GetConsolePos() => length;

		public override void ClearTextFromPos(int pos)
		{
			if (pos < 0)
				pos = 0;
			while (length > pos && para.Inlines.LastInline is Run run)
			{
				int keep = run.Text.Length - (length - pos);
				if (keep > 0)
				{
					run.Text = run.Text.Substring(0, keep);
					length = pos;
				}
				else
				{
					para.Inlines.Remove(run);
					length -= run.Text.Length;
				}
			}
		}
	}
}
