/*
 * A modal window whose button handlers all close it with DialogResult false. Close and Skip also
 * record a RefreshReason, which callers read back through ResolveParser to tell those exits apart.
 * CollectParser and ExcludeParser store and return one string. RevertAccount reports whether
 * schema has been assigned, and the constructor leaves it null.
 */
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using Utils;

namespace DocuFreezer.Instances
{
    /// <summary>
    /// Interaction logic for MissingFileFinder.xaml
    /// </summary>
    public partial class RuleListenerInstance : Window
    {
        private DocuFreezer.Polices.Server schema;
        #region Properties (3) 

        public string ExcludeParser()
        {
            return m_Initializer;
        }
        public void CollectParser(string asset)
        {
            m_Initializer = asset;
        }
        public RefreshReason ResolveParser()
        {
            return m_Filter;
        }
        /// <summary>
        /// This setter is private, so only the Close and Skip handlers change the stored reason.
        /// </summary>
        private void SetReason(RefreshReason reason)
        {
            m_Filter = reason;
        }

        #endregion Properties 



        #region Fields (2) 

        private string m_Initializer;

        /// <summary>
        /// Until a button sets it, this holds default(RefreshReason), which is Skip because Skip is
        /// the first member and has the value 0.
        /// </summary>
        private RefreshReason m_Filter;

        #endregion Fields 



        // store info if something is changing, or wizard was canceled
        private bool m_Rules;




        #region Methods (7) 

        // Public Methods (2) 

        public RuleListenerInstance()
            : base()
        {
            schema = null;
            InitializeComponent();
        }

        // Private Methods (5) 

        private void Close_Click(object sender, RoutedEventArgs e)
        {
            SetReason(RefreshReason.Close);
            DialogResult = false;
        }
        public bool? RevertAccount()
        {
            // The result is true only when schema has been assigned; both return paths give the
            // same value.
            bool bCanBeShowed = schema != null;

            if (schema == null)
                return bCanBeShowed;

            return bCanBeShowed;
        }
        private void Skip_Click(object sender, RoutedEventArgs e)
        {
            SetReason(RefreshReason.Skip);
            DialogResult = false;
        }

        private void Continue_Click(object sender, RoutedEventArgs e)
        {
            // Continue and FindFile close without recording a reason, so ResolveParser then
            // returns the default Skip or whatever reason was stored earlier.
            DialogResult = false;
        }



        private void FindFile_Click(object sender, RoutedEventArgs e)
        {
            DialogResult = false;
        }

        #endregion Methods 

        public enum RefreshReason
        {
            Skip,
            Close,
        }
    }
}
