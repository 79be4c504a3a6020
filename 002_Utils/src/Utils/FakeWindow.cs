using System;
using System.Windows.Forms;

namespace Utils
{
	/// <summary>
	/// An invisible message-only window: its handle is the address other processes send window
	/// messages to, and Hook receives them (what Hook handles does not go on to the default
	/// window procedure).
	/// </summary>
	public class FakeWindow : IDisposable
	{
		public delegate IntPtr WndProcHook(IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam, ref bool handled);

		class MessageWindow : NativeWindow
		{
			public FakeWindow owner;

			protected override void WndProc(ref Message m)
			{
				bool handled = false;
				var result = owner.Hook?.Invoke(m.HWnd, m.Msg, m.WParam, m.LParam, ref handled) ?? IntPtr.Zero;
				if (handled)
					m.Result = result;
				else
					base.WndProc(ref m);
			}
		}

		MessageWindow window;
		public WndProcHook Hook;
		public string errorDetails;

		public IntPtr Handle { get { return window?.Handle ?? IntPtr.Zero; } }

		/// <summary>Makes the window (once) and returns its handle; IntPtr.Zero with errorDetails on failure.</summary>
		public IntPtr Create()
		{
			if (window != null)
				return window.Handle;
			try
			{
				window = new MessageWindow { owner = this };
				window.CreateHandle(new CreateParams { Parent = new IntPtr(-3) /* HWND_MESSAGE */ });
				return window.Handle;
			}
			catch (Exception e)
			{
				errorDetails = e.Message;
				window = null;
				return IntPtr.Zero;
			}
		}

		/// <summary>Destroys the window; Create makes a new one.</summary>
		public void Clear()
		{
			window?.DestroyHandle();
			window = null;
		}

		public void Dispose() { Clear(); }
	}
}
