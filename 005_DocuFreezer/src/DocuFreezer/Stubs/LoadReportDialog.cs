/*
 * Shows the text in reportText in a modal window. ShowReport puts it into Text_txt and returns the
 * result of ShowDialog. When the text is null, empty or whitespace, it calls CountRecord(false)
 * and returns false without showing the window.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Models;

namespace DocuFreezer.Stubs
{
    public partial class LoadReportDialog
    {
        object _AnnotationIssuer;
        /// <summary>
        /// Starts as an empty string rather than null; ShowReport treats both alike, so an instance
        /// whose text is never set takes the no-show path.
        /// </summary>
        private string reportText = "";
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
        public LoadReportDialog()
        {
            // InitializeComponent creates Text_txt, so ShowReport depends on the constructor
            // having run before it sets the text.
            this.InitializeComponent();
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void OkButton_Click(object sender, System.Windows.RoutedEventArgs e)
        {
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public System.Nullable<bool> ShowReport()
        {
            // IsNullOrWhiteSpace also rejects text such as " \n ", which the IsNullOrEmpty check
            // in PageExpressionMapper.CancelRecord would still display.
            if (String.IsNullOrWhiteSpace(reportText) == false)
            {
                Text_txt.Text = reportText;
                // ShowDialog blocks until the window closes; its result is true, false or null
                // depending on DialogResult.
                return ShowDialog();
            }
            else
            {
                CountRecord(false);
                // To the caller, this plain false looks the same as a dialog closed with
                // DialogResult false.
                return false;
            }
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void CloseButton_Click(object sender, RoutedEventArgs e)
        {
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void MoreInformation_MouseLeftButtonDown(object sender, RoutedEventArgs e)
        {
        }

        static LoadReportDialog()
        {
            // Runs once per type, before the first LoadReportDialog is created.
            AdapterInfoModel.RunMapper();
        }
    }
}
