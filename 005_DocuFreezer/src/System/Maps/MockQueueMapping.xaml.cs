using System.Diagnostics.CodeAnalysis;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;

namespace System.Maps
{
	public partial class MockQueueMapping : Window
	{


		private bool autoClosed = false;
		private Exporters.Val _CloseTimer = null;

		public int _CallbackIssuer = 0;
		public TimeSpan m_SpecificationIssuer;

		/// <summary>
		/// Dialog to inform that delayed content is beeing created.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
        public MockQueueMapping()
		{

			InitializeComponent();

			this._CallbackIssuer = 5;
			this.m_SpecificationIssuer = TimeSpan.FromSeconds(1);


		}

		[MethodImpl(MethodImplOptions.NoInlining)]
        private void IncludeQueue(object sender, System.Windows.RoutedEventArgs e)
		{

			// The count starts from the 5 set in the constructor.
			this.OpenContainingFolder_btn.Content = "Close in " + this._CallbackIssuer + " seconds";
			this._CloseTimer = new Exporters.Val(System.Windows.Threading.DispatcherPriority.Normal, this.m_SpecificationIssuer, () =>
			{
				// Closes only once the count drops below zero, so 0 is still shown. Starting at 5,
				// the texts are 5 down to 0, then the window closes on the next call.
				if (--this._CallbackIssuer < 0)
				{
					// Set before Close, so it is already true while the window closes.
					this.autoClosed = true;
					this.Close();
				}
				else
				{
					this.OpenContainingFolder_btn.Content = "Close in " + this._CallbackIssuer + " seconds";
				}
			}, this.Dispatcher);
		}

		/// <summary>
		/// Show this dialog.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
        [SuppressMessage("Design", "CA1031:Do not catch general exception types", Justification = "<Pending>")]
        public bool? ValidateQueue()
		{
			// Any exception from ShowDialog yields null instead of propagating.
			try
			{
				return this.ShowDialog();
			}
			catch
			{
				return null;
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
        private void DeleteQueue(object sender, System.Windows.RoutedEventArgs e)
		{
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
        private void CompareQueue(object sender, System.Windows.RoutedEventArgs e)
		{
		}
    }
}
