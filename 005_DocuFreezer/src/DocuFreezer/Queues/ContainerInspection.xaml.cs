/*
 * A final wizard page with two ways to show it. ShowAsWizardPage shows it modally and returns the
 * window itself (set in the constructor) when Finish set DialogResult true, or null otherwise.
 * ReadAccount shows it modelessly through DocuFreezerGlobalExtension.Invoke and returns true.
 */
using System.Windows;
using DocuFreezer.Polices;
using Utils;
using DocuFreezer.Bridges;
using DocuFreezer.Configurations;

namespace DocuFreezer.Queues
{
    /// <summary>
    /// Interaction logic for ContainerInspection.xaml
    /// </summary>
    public partial class Model : Window, DocuFreezer.Bridges.MockServerBridge
    {
        #region Fields (2) 

        private DocuFreezer.Bridges.MockServerBridge instance;

        private bool _finished;

        #endregion Fields 

        #region Constructors (1) 

        public Model(Window setup)
            : base()
        {
            InitializeComponent();
            instance = this;
        }

        #endregion Constructors 


        #region Methods (3) 

        public DocuFreezer.Bridges.MockServerBridge ShowAsWizardPage()
        {
            if (instance == null)
                return null;

            // Closing the window any way other than Finish leaves the result false, and the method
            // returns null.
            if ((bool)ShowDialog())
            {
                return instance;
            }

            return null;
        }

        private void Finish_Click(object sender, RoutedEventArgs e)
        {
            DialogResult = true;
        }

        public bool? ReadAccount()
        {
            DocuFreezerGlobalExtension.Invoke(() =>
            {
                Show();
            }
        );

            // The returned value does not depend on what happens inside the Show call.
            return true;
        }

        #endregion Methods 
    }
}
