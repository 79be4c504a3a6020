/*
 * A WPF window that binds to itself and raises PropertyChanged for "Transition_Milliseconds" while
 * a one-second DispatcherTimer counts down. On each tick, the selected button's Tag (or 1 when
 * none is selected) is compared with the constructor's position. A match counts down and closes
 * the window once the count drops below zero, and a mismatch resets it to 5. The position's parity
 * also picks which button gets initial focus.
 */
using        System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;

namespace System.States
{
	public partial class CreatorIssuer : Window, INotifyPropertyChanged
	{



		/// <summary>
		/// The initializer of 10 is overwritten by the constructor, so the field always ends up
		/// holding the passed position.
		/// </summary>
		private readonly int m_Position = 10;
		private int m_SecondsLeft = 0;
		private int _InvocationIssuer;
		private string configIssuer;
		private readonly DispatcherTimer m_CloseTimer;
		private Button m_SelectedButton = null;

		private bool m_AutoClosed = false;

		public event PropertyChangedEventHandler PropertyChanged;
		[MethodImpl(MethodImplOptions.NoInlining)]
        protected virtual void OnPropertyChanged(string propertyName = null)
		{
			// With no subscribers the null-conditional call does nothing.
			PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
        public CreatorIssuer(int item_Position)
		{

			this.InitializeComponent();

			// Setting DataContext to the window makes its own properties the source of XAML
			// bindings.
			this.SetValue(DataContextProperty, this);

			this.DataContext = this;



			// Casts the number to the char with that code and appends a dot, for example 65 gives
			// "A.".
			this.configIssuer = ((char)item_Position).ToString() + ".";
			this.m_Position = item_Position;
			this.m_SecondsLeft = 5;
			_InvocationIssuer = 1;

			this.m_CloseTimer = new DispatcherTimer(DispatcherPriority.Normal, this.Dispatcher)
			{
				Interval = TimeSpan.FromSeconds(1)
			};
			this.m_CloseTimer.Tick += (object sender, EventArgs e) =>
		   {

			   // The Tag is unboxed as char and the conditional widens to int, so value is that
			   // char's code, or 1 with no selection.
			   var value =

			   m_SelectedButton != null ?
			   (char)m_SelectedButton.Tag
			   :
			   1;

			   if (item_Position == value)
			   {
				   // Starting from 5, matching ticks show 4 down to 0, and the sixth matching tick
				   // takes the count to -1 and closes.
				   if (--this.m_SecondsLeft < 0)
				   {
					   this.m_AutoClosed = true;
					   this.Close();

				   }
				   else
				   {
					   OnPropertyChanged("Transition_Milliseconds");

				   }
			   }
			   else
			   {
				   // Any mismatching tick restores the full 5 seconds.
				   this.m_SecondsLeft = 5;
				   OnPropertyChanged("Transition_Milliseconds");

			   }
		   };

			// In C# -1 % 2 is -1, so negative odd positions focus Cancel, like even ones.
			if (item_Position % 2 == 1)
			{
				this.Order_btn.Focus();
			}
			else
			{
				this.Cancel_btn.Focus();
			}

		}

		[MethodImpl(MethodImplOptions.NoInlining)]
        private void DestroyQueue(object sender, System.Windows.RoutedEventArgs e)
		{
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
        private void AwakeQueue(object sender, EventArgs e)
		{
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
        private void RemoveQueue(object sender, System.Windows.RoutedEventArgs e)
		{
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
        private void UpdateQueue(object sender, System.Windows.RoutedEventArgs e)
		{
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
        private void AddQueue(object sender, System.ComponentModel.CancelEventArgs e)
		{

        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static int DisableQueue(int columnvalue)
		{
			// Cycles through 1, 2, 3: for example 3 becomes 4 and wraps to 1, while 0 gives 1 and
			// -5 gives -4 unchanged.
			var neWLEngth = columnvalue + 1;
			if (neWLEngth > 3)
				neWLEngth = 1;
			return neWLEngth;
		}
	}
}
