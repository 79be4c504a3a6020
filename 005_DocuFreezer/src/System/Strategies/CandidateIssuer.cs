/*
 * Sets up an object that is its own data source. The constructor runs InitializeComponent, keeps
 * the SetterFieldAuth it receives, and creates a ValueIssuerState from
 * WorkerFieldModel.GetWorkitemWorker.UpdateStatus. It then sets DataContext to this. The readonly
 * fields can be assigned only in that constructor, and the static constructor runs
 * AdapterInfoModel.RunMapper before the type is first used.
 */
using System.Windows;
using System.Windows.Controls;
using System.Security.Principal;
using System.Files;
using System.Forms;
using System.States;
using System.Misc;
using System.Exporters;
using System.Models;
using DocuFreezer.Authentication;
using DocuFreezer.Common;
using System.Windows.Navigation;
using System.Packages;

namespace System.Strategies
{
    public partial class CandidateIssuer
    {
        #region --------------- Data members ------------------

        /// <summary>
        /// Readonly and assigned in the constructor, so the same ValueIssuerState serves the object
        /// for its whole life.
        /// </summary>
        private readonly ValueIssuerState serializerIssuer;
        readonly Val iteratorIssuer;
        readonly SetterFieldAuth composerIssuer;
        private string interceptorIssuer;

        private bool m_HelperIssuer = false;

        #endregion

        
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public CandidateIssuer(SetterFieldAuth key)
        {
            // DataContext is set last, after both fields are assigned, so bindings created here
            // have no data context until then and resolve once it is set.
            InitializeComponent();

            // composerIssuer is readonly, so this constructor is the only place that can set it.
            composerIssuer = key;
            // create the busy indicator
            serializerIssuer = new ValueIssuerState(WorkerFieldModel.GetWorkitemWorker.UpdateStatus);

            // set the data context
            DataContext = this;
        }

        /// <summary>
        /// Runs once, before the first CandidateIssuer is created; a failure in RunMapper makes
        /// every later use of the type throw TypeInitializationException.
        /// </summary>
        static CandidateIssuer()
        {
            AdapterInfoModel.RunMapper();
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        void InterruptRecord(object config, RoutedEventArgs caller)
        {
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void RateRecord()
        {
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private bool PopRecord()
        {
            return true;
        }

        #region --------------- Event handlers ------------------

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void PublishRecord(object param, RoutedEventArgs counter)
        {
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void ChangeRecord(object config, RoutedEventArgs ord)
        {
        }
        #endregion

        #region ------------- Methods -------------

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        void RunRecord()
        {
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        void DefineRecord(object first, NavigationEventArgs second)
        {
        }

        #endregion
    }
}
