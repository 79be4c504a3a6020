/*
 * A WPF window shown modally through PrepareQueue. Any exception thrown while the dialog runs is
 * passed to the running App's HandleException. The caller then gets null instead of a true or
 * false dialog result, so it can tell a failure from a plain cancel.
 */
using System.Diagnostics.CodeAnalysis;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace System.Filters
{
	/// <summary>
	/// Interaction logic for LogViewer.xaml
	/// </summary>
	public partial class WrapperQueueFilter : Window
	{
		/// <summary>
		/// Static, so one value is shared by every instance of the window rather than kept per
		/// window.
		/// </summary>
		static bool m_ExceptionIssuer = false;
		private States.ValueIssuerState policyIssuer = null;
		private bool productIssuer = false;

		/// <summary>
		/// Applicqtion Log (Information, Warning, Error)
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
        public WrapperQueueFilter(string v, bool extractivk)
		{


			// Loads the XAML layout and connects its named elements and handlers; neither
			// constructor argument is stored.
			this.InitializeComponent();
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
        [SuppressMessage("Design", "CA1031:Do not catch general exception types", Justification = "<Pending>")]
        public bool? PrepareQueue(string asset)
		{
			try
			{
				// Blocks until the window closes and returns its DialogResult.
				return this.ShowDialog();
			}
			catch (Exception ex)
			{
				((App)System.Windows.Application.Current).HandleException(ex);
				// Null here marks a failed dialog, which is distinct from false.
				return null;
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
        public void FlushQueue(string var1)
		{
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
        private void SetupQueue()
		{
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
        private void NewQueue(object sender, System.Windows.RoutedEventArgs e)
		{
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
        private void SearchQueue(object sender, System.Windows.RoutedEventArgs e)
		{
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
        private void LogoutQueue(object sender, System.Windows.RoutedEventArgs e)
		{
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
        private void PatchQueue(object sender, System.Windows.Input.KeyEventArgs e)
		{
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
        private void ComputeQueue(object sender, EventArgs e)
		{
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
        private void VisitQueue()
		{
		}
    }
}
