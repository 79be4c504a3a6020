using System.Windows;
using System.Windows.Interop;

namespace Utils
{
	/// <summary>The screen a window is on.</summary>
	public class MultiMonitorHelper
	{
		readonly Window window;

		public MultiMonitorHelper(Window window) { this.window = window; }

		/// <summary>
		/// The work area (in device-independent units) of the screen that holds the window, or of
		/// the primary screen when there is no window.
		/// </summary>
		public Rect GetWorkAreaDefaulted()
		{
			if (window == null)
				return SystemParameters.WorkArea;
			var handle = new WindowInteropHelper(window).Handle;
			if (handle == System.IntPtr.Zero)
				return SystemParameters.WorkArea;
			var wa = System.Windows.Forms.Screen.FromHandle(handle).WorkingArea;
			var source = PresentationSource.FromVisual(window);
			var m = source?.CompositionTarget?.TransformFromDevice ?? System.Windows.Media.Matrix.Identity;
			var tl = m.Transform(new Point(wa.Left, wa.Top));
			var br = m.Transform(new Point(wa.Right, wa.Bottom));
			return new Rect(tl, br);
		}
	}
}
