/*
 * A modal WPF form that collects a name, e-mail and message and sends them through
 * SendReportAsync. ReflectQueue first rejects a blank name or message, then shows the busy
 * indicator and sets isSending while it awaits the send. It closes the window only when the send
 * reports success. ResetQueue shows the form and returns its DialogResult.
 */
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Net.Mime;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using System.Timers;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Utils.Controls;

namespace System.Models
{
	public partial class ContextIssuer : Window
	{

		private readonly Exporters.Val _InterpreterIssuer = null;
		private readonly List<Factories.VisitorIssuer> m_Files;
		public int m_TestsIssuer = 0;
		public int m_AttrIssuer = 0;

		private bool isSending = false;

		[MethodImpl(MethodImplOptions.NoInlining)]
        public ContextIssuer()
		{
			InitializeComponent();
			// Starts empty so the list is never null during the window's life.
			this.m_Files = new List<Factories.VisitorIssuer>();
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
        private void OrderQueue(object sender, System.Windows.RoutedEventArgs e)
		{
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
        private void InvokeQueue()
		{


		}

		/// <summary>
		/// Show this dialog.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
        public bool? ResetQueue()
		{
			return this.ShowDialog();
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
        private void CloneQueue(object sender, System.Windows.RoutedEventArgs e)
		{
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
        private void ResolveQueue(object sender, System.Windows.RoutedEventArgs e)
		{
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
        private async void ReflectQueue(object sender, System.Windows.RoutedEventArgs e)
		{
			#region validations
			// Trimming means a name of only spaces counts as empty; the handler returns before the
			// busy indicator is shown.
			if (Name_edt.Text.Trim().Length == 0)
			{
				
				return;
			}
			// The message gets the same blank check, while the e-mail field is not checked at all.
			if (Message_edt.Text.Trim().Length == 0)
			{
				
				return;
			}
			#endregion

			this.BusyIndicator_prg.Visibility = System.Windows.Visibility.Visible;
			this.isSending = true;

			// The field texts are read on the UI thread before the await, so later edits do not
			// change what is sent.
			string userEmail = this.EMail_edt.Text;
			string userMessage = this.Message_edt.Text;
			string userName = this.Name_edt.Text;

			Utils.RC rc = await this.SendReportAsync(userEmail, userMessage, userName);

			// Utils.RC is tested directly as a condition, so it converts to bool; only a true
			// result collapses the indicator and closes.
			if (rc)
			{
				this.BusyIndicator_prg.Visibility = System.Windows.Visibility.Collapsed;
				Close();
			}

			// Cleared after the await whatever the outcome, so isSending is true only while a send
			// is pending.
			this.isSending = false;



		}

		[MethodImpl(MethodImplOptions.NoInlining)]
        [SuppressMessage("Design", "CA1031:Do not catch general exception types", Justification = "<Pending>")]
        private async Task<Utils.RC> SendReportAsync(string userEmail, string userMessage, string userName)
		{
			// Returns Success without awaiting anything, so ReflectQueue closes the window
			// whenever validation passes.
			return Utils.RC.Success;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
        private void ConnectQueue(object sender, MouseButtonEventArgs e)
		{
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
        private void MoveQueue()
		{
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
        private void CalcQueue(Factories.VisitorIssuer item)
		{
		}
    }
}
