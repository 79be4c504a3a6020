/*
 * Shows a dialog asking a free-version user who has converted many files to buy a licence or
 * continue. The constructor stores the file count, and ResetProccesor rounds it down to hundreds,
 * fills the text, hides the window's close button and starts a one-second timer. FindProccesor
 * counts the continue button down through m_Facade, then enables it and shows the close button
 * again. The fields are shared by these handlers, so ResetProccesor must run before the timer
 * ticks or an order is placed.
 */
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;

using Utils.Localization;
using Utils.Styles;

using DocuFreezer.Mocks;

namespace DocuFreezer.Connections
{
    /// <summary>
    /// Interaction logic for SuspectCommercialUsingDialog.xaml
    /// </summary>
    public partial class PolicyPrototypeConnector : Window, INotifyPropertyChanged
    {
        private int m_Context;
        private int _Property;
        private string m_Interceptor;
        private Button _Item;
        /// <summary>
        /// Countdown start: ticks show "(4)", "(3)", "(2)", then the plain label on the fourth
        /// tick.
        /// </summary>
        private int m_Facade = 4;
        private DispatcherTimer initializer = new DispatcherTimer();

        public event PropertyChangedEventHandler PropertyChanged;
        protected virtual void OnPropertyChanged(string ident)
        {
            if (PropertyChanged != null)
                PropertyChanged(this, new PropertyChangedEventArgs(ident));
        }

        public PolicyPrototypeConnector(int keymin)
        {
            m_Context = keymin;
            
            // The custom dialog chrome is applied only on Windows 8 or later; older systems keep
            // the default frame.
            if (Environment.OSVersion.Version >= new Version(6, 2)) // Windows 8
            {
                (Application.Current as App).SetWindowStyle(this, WindowChrome_Style.WindowKind.Dialog);
            }

            InitializeComponent();
            
            Text0_txt.Text = String.Format(T._("You've converted more than {0} files!"), 300);
        }

        private void ResetProccesor(object sender, RoutedEventArgs e)
        {
            // Searches the window's visual tree for the button named "CloseButton", so that it can
            // be hidden until the countdown ends.
            _Item = Utils.Func.FindChild(this,
                delegate(DependencyObject chld)
                {
                    Button btn = chld as Button;
                    if (btn != null)
                    {
                        return btn.Name == "CloseButton";
                    }

                    return false;
                }) as Button;
            if (_Item != null)
            {
                _Item.Visibility = Visibility.Collapsed;
            }

            m_Interceptor = T._("Let me convert 100 more files");
            // Rounds the count down to hundreds: 357 becomes 300, and anything below 100 becomes
            // 0, which is then shown as 100.
            _Property = CheckProccesor(m_Context);
            if (_Property == 0)
                _Property = 100;

            Text1_txt.Text = String.Format(T._("{0} helped you convert more than {1} files since you installed it. In most cases {2} files look too much for personal use!\n\nPlease note, that free version of {3} may only be used for personal purposes. Thank you for playing fair!"), 
                                                "DocuFreezer", 
                                                _Property, 
                                                _Property, 
                                                "DocuFreezer");
            OnPropertyChanged("");

            // ActualWidth is filled in only after layout has run, so before layout this width
            // comes out as 10.
            Order_btn.Width = Continue_btn.ActualWidth + Cancel_btn.ActualWidth + 10;
            initializer.Tick += new EventHandler(FindProccesor);
            initializer.Interval = new TimeSpan(0, 0, 1);
            initializer.Start();
        }

        private void FindProccesor(object sender, EventArgs e)
        {
            // Post-decrement: the label shows the value before it drops, so on the fourth tick
            // "(1)" is written and then replaced at once.
            Continue_btn.Content = m_Interceptor + String.Format(" ({0})", m_Facade--);
            if (m_Facade == 0)
            {
                initializer.Stop();
                Continue_btn.Content = m_Interceptor;
                Continue_btn.IsEnabled = true;
                
                if (_Item != null)
                {
                    _Item.Visibility = Visibility.Visible;
                }
            }
        }

        private void FillProccesor(object sender, RoutedEventArgs e)
        {
            DialogResult = true;
            this.Close();
        }

        private void InstantiateProccesor(object sender, RoutedEventArgs e)
        {
			// Maps the rounded count to an order code: 300 gives 1 ("01"), 200 gives 0 ("00"), 100
			// gives -1 and is clamped to 1, and 10500 is capped at 99.
			_Property = (_Property - 200) / 100;
            if (_Property < 0)
                _Property = 1;
            else if (_Property > 99)
                _Property = 99;

            Process.Start((Application.Current as App).MoveSingleton("commercial-suspect", "limits_order_" + _Property.ToString("D2")));
		}

        private void RateProccesor(object sender, CancelEventArgs e)
        {
            // Stops the timer so that no tick updates the buttons after closing has begun.
            initializer.Stop();
        }

        internal static int CheckProccesor(int idx_value)
        {
            // Integer division drops the remainder, for example 999 gives 900.
            return (idx_value / 100) * 100;
        }
    }
}
