/*
 * Declares a type that implements INotifyPropertyChanged. Its PropertyChanged event starts with an
 * empty delegate, so raising it never meets a null handler list even when nobody has subscribed.
 * The instance constructor builds the component with InitializeComponent, and the static
 * constructor runs AdapterInfoModel.RunMapper once before the type is first used.
 */
using System.Windows;
using System.Windows.Controls;
using System.ComponentModel;
using System.Models;

namespace DocuFreezer.Listeners
{
    public partial class ValProcessListener : INotifyPropertyChanged
    {
        #region ------------- Data members --------------

        private bool tokenIssuer;

        // Event to raise when a property changes
        public event PropertyChangedEventHandler PropertyChanged = delegate { };

        #endregion  // Data members

        #region ------------- Events -------------
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        protected virtual void OnPropertyChanged(string info)
        {
        }
        #endregion  // Implementations

        #region ---------------- Constructor ----------------

        /**
         * Constructor
         */
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public ValProcessListener()
        {
            this.InitializeComponent();
        }

        /// <summary>
        /// Runs at most once per process for this type, before the instance constructor; an
        /// exception from RunMapper surfaces as TypeInitializationException on every later use of
        /// the type.
        /// </summary>
        static ValProcessListener()
        {
            AdapterInfoModel.RunMapper();
        }

        #endregion  // Constructor

        #region ------------- Event Handlers -------------

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void InstantiateRecord(object i, RoutedEventArgs cust)
        {

        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void FindRecord(object task, RoutedEventArgs caller)
        {

        }


        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void QueryRecord(object item, RoutedEventArgs cfg)
        {
        }
        #endregion  // Event Handlers
    }
}
