/*
 * A wizard-page window that ShowAsWizardPage shows modally. It returns the window itself (stored
 * in _System by the constructor) only when Next closed it with DialogResult true, and null
 * otherwise.
 */
using System.Windows;
using DocuFreezer.Bridges;
using DocuFreezer.Polices;

namespace DocuFreezer.Shared
{
    /// <summary>
    /// Interaction logic for ContainerRadioGroupExp.xaml
    /// </summary>
    public partial class Container : Window, DocuFreezer.Bridges.MockServerBridge
    {
        private DocuFreezer.Bridges.MockServerBridge _System;

        private bool _Status;

        public Container(Window i)
            : base()
        {
            InitializeComponent();
            _System = this;
        }

        #region Methods (2) 

        private void Next_Click(object sender, RoutedEventArgs e)
        {
            // Next clears _Status before closing with true.
            _Status = false;
            DialogResult = true;
        }

        public DocuFreezer.Bridges.MockServerBridge ShowAsWizardPage()
        {
            if (_System == null)
                return null;

            if ((bool)ShowDialog())
            {
                return _System;
            }

            return null;
        }

        #endregion Methods 
    }

}
