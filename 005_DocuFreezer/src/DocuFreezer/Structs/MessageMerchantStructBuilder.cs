/*
 * A WPF dialog window whose handlers fill in free-version notice text, report acceptance to the
 * caller and start an external process. One handler sets both text blocks and raises
 * PropertyChanged. A second closes the window with a true dialog result. A third passes the string
 * returned by the app's MoveSingleton call to Process.Start.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using DocuFreezer.Mocks;
using Microsoft.Win32;
using Utils;
using DocuFreezer;
using System.Windows.Shell;
using System.Windows.Threading;
using System.Diagnostics;
using Utils.Localization;
using Utils.Styles;

namespace DocuFreezer.Structs
{
    public partial class MessageMerchantStructBuilder : Window, INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;
        protected virtual void OnPropertyChanged(string ident)
        {
            // Copying the delegate first means a subscriber removed between the null check and the
            // call cannot cause a null invocation.
            PropertyChangedEventHandler handler = PropertyChanged;
            if (handler != null) handler(this, new PropertyChangedEventArgs(ident));
        }

        public MessageMerchantStructBuilder()
        {
            ((App)Application.Current).SetWindowStyle(this, WindowChrome_Style.WindowKind.Dialog);
            InitializeComponent();
        }

        /// <summary>
        /// The version is built as "4.0" from 4 and 0, so the first text reads "Free version of
        /// DocuFreezer 4.0 is ready…". Each template passes through T._ before formatting.
        /// </summary>
        private void ValidateProccesor(object sender, RoutedEventArgs e)
        {
            // text
            Text1_txt.Text = String.Format(T._("Free version of {0} {1} is ready to convert your documents!\n\nPlease note that the free version will add a demo label to each of your converted document.", ""), "DocuFreezer", String.Format("{0}.{1}", 4, 0));
            Text2_txt.Text = String.Format(T._("This version of {0} is free for personal use only. Thank you for playing fair!", ""), "DocuFreezer");

            this.OnPropertyChanged("");
        }

        private void ChangeProccesor(object sender, RoutedEventArgs e)
        {
            // A caller that opened this window with ShowDialog receives true.
            this.DialogResult = true;
            this.Close();
        }

        private void StartProccesor(object sender, RoutedEventArgs e)
        {
            System.Diagnostics.Process.Start(((App)Application.Current).MoveSingleton("nagscreen", "df-nag-screen"));
        }
    }
}
