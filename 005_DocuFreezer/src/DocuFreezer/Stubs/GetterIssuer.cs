using System;
using System.Windows;
using System.Windows.Controls;
using System.Models;

namespace DocuFreezer.Stubs
{
    public partial class GetterIssuer
    {
        object _AnnotationIssuer;
        private string _IndexerIssuer = "";
        private bool _PrinterIssuer = false;
        private bool m_SystemIssuer;

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        [System.Runtime.CompilerServices.SpecialName]
        public string LogoutRecord()
        {
            return null;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        [System.Runtime.CompilerServices.SpecialName]
        public void PatchRecord(string config)
        {
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        [System.Runtime.CompilerServices.SpecialName]
        public bool VisitRecord()
        {
            return true;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        [System.Runtime.CompilerServices.SpecialName]
        private void CountRecord(bool haveinfo)
        {
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public GetterIssuer()
        {
            // InitializeComponent creates Text_txt, so SetupRecord depends on the constructor
            // having run before it sets the text.
            this.InitializeComponent();
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void FlushRecord(object config, System.Windows.RoutedEventArgs caller)
        {
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public System.Nullable<bool> SetupRecord()
        {
            // A message that is null, empty or only whitespace is never shown; the window opens
            // only when there is real text to display.
            if (String.IsNullOrWhiteSpace(_IndexerIssuer) == false)
            {
                Text_txt.Text = _IndexerIssuer;
                // ShowDialog blocks until the window closes and returns its DialogResult, so the
                // caller can get true, false or null.
                return ShowDialog();
            }
            else
            {
                // With no message the window is never shown, so CountRecord(false) is called here
                // and false is returned in place of a dialog result.
                CountRecord(false);
                return false;
            }
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void NewRecord(object def, RoutedEventArgs col)
        {
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void SearchRecord(object key, RoutedEventArgs ord)
        {
        }

        static GetterIssuer()
        {
            // Runs once per type, before the first GetterIssuer is created.
            AdapterInfoModel.RunMapper();
        }
    }
}
