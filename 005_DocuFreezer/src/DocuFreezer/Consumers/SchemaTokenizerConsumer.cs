/*
 * Builds a SchemaTokenizerConsumer around a MerchantIssuer and a bool flag. The constructor first
 * runs InitializeComponent, then keeps the issuer as given and wraps the flag in a new Val; both
 * fields are set once, there. Before the first instance exists, the static constructor runs
 * AdapterInfoModel.RunMapper.
 */
using System.Factories;
using System.Windows;
using System.Windows.Controls;
using System.Misc;
using System.Exporters;
using System.Models;
using DocuFreezer.Authentication;

namespace DocuFreezer.Consumers
{
    public partial class SchemaTokenizerConsumer
    {
        /// <summary>
        /// Assigned only in the constructor, from its task argument; nothing in this class writes
        /// it again.
        /// </summary>
        private MerchantIssuer statusIssuer;
        /// <summary>
        /// Each instance gets its own Val, built from the constructor's iscol flag.
        /// </summary>
        private Val _ClassIssuer;
        private bool m_ResolverIssuer;

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public SchemaTokenizerConsumer(MerchantIssuer task, bool iscol)
        {
            // Runs before the two assignments below, so any code it triggers that read
            // statusIssuer or _ClassIssuer would still find them null.
            InitializeComponent();

            // Get a reference to Task to work with it locally
            statusIssuer = task;
            // Get a reference to the open/save choice to work with it locally
            _ClassIssuer = new Val(iscol);
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        void AwakeRecord(object ident, RoutedEventArgs map)
        {
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void RemoveRecord(object i, RoutedEventArgs reg)
        {
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void UpdateRecord(object ident, RoutedEventArgs pred)
        {
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void AddRecord(object def, RoutedEventArgs pred)
        {
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private bool DisableRecord()
        {
            return true;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void PrepareRecord()
        {
        }

        /// <summary>
        /// Runs once per type, before the first instance is created or a static member is used; if
        /// RunMapper throws, the type stays unusable for the rest of the process.
        /// </summary>
        static SchemaTokenizerConsumer()
        {
            AdapterInfoModel.RunMapper();
        }
    }
}
