/*
 * Code-behind for a find and replace window that takes FindReplaceMgr as its view model. Button
 * clicks and the Escape key are forwarded to that model or close the window.
 */
namespace FindReplace
{
    using System;
    using System.Windows.Controls;
    using System.Windows;
    using System.Windows.Input;
    using DocuFreezer.Visitors;

    /// <summary>
    /// Interaction logic for FindReplaceDialog.xaml
    /// </summary>
    public partial class FindReplaceDialog
    {
        private FindReplaceMgr TheVM;

        public FindReplaceDialog(FindReplaceMgr theVM)
        {
            // DataContext and the optional hook are set before InitializeComponent, so bindings
            // and the hook see the model while the XAML loads.
            DataContext = TheVM = theVM;

            if (TheVM.BeforeInitializeComponent != null)
            {
                TheVM.BeforeInitializeComponent(this);
            }

            InitializeComponent();
        }

        private void FindNextClick(object sender, RoutedEventArgs e)
        {
            TheVM.FindNext(false);
        }

        private void ReplaceClick(object sender, RoutedEventArgs e)
        {
            TheVM.Replace();
        }

        private void ReplaceAllClick(object sender, RoutedEventArgs e)
        {
            TheVM.ReplaceAll(true);
        }

        private void Window_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == System.Windows.Input.Key.Escape)
            {
                this.Close();
            }
        }
    }
}
