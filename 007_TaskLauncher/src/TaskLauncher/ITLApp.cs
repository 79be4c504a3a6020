using System;

namespace TaskLauncher
{
	/// <summary>A window procedure hook, the shape of WPF's HwndSourceHook, so TLCore needs no WPF type.</summary>
	internal delegate IntPtr TLWndProc(IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam, ref bool handled);

	/// <summary>
	/// What TLCore asks of the program's window (MainWindow): its handle and message hook, the
	/// UI thread, visibility, title and status line.
	/// </summary>
	internal interface ITLApp
	{
		/// <summary>The handle of the window that receives the owner's messages.</summary>
		IntPtr QueueWindowHWND { get; }
		bool IsMainWindowVisible { get; }
		void AddWndProcHook(TLWndProc hook);
		/// <summary>Runs the action later on the UI thread.</summary>
		void BeginInvokeMethod(Action action);
		/// <summary>Lets the window repaint while a job runs on the UI thread.</summary>
		void ForceRefreshUI();
		void ShowApp();
		void HideApp();
		void QuitApp();
		void SetMainWindowTitle(string title);
		void SetBuildInfoText(string text);
	}
}
