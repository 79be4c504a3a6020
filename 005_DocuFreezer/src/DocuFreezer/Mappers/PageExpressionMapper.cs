/*
 * Decides whether to show a modal window with a message. CancelRecord copies the text held in
 * parserIssuer into the Text_txt control and opens the window with ShowDialog. When that text is
 * null or empty, it instead passes GridRowChangedType.Close to GetRecord and returns false without
 * opening the window. The nested GridRowChangedType enum supplies that value, and the static
 * constructor runs AdapterInfoModel.RunMapper before the type is first used.
 */
using System;
using System.Windows;
using System.Misc;
using System.States;
using System.Exporters;
using System.Models;

namespace DocuFreezer.Mappers
{
    public partial class PageExpressionMapper
    {
        private Val m_AlgoIssuer;
        private string parserIssuer;
        /// <summary>
        /// Typed by the nested GridRowChangedType enum, so its default value 0 is not a named
        /// member.
        /// </summary>
        private GridRowChangedType ruleIssuer;
        private bool methodIssuer;

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        [System.Runtime.CompilerServices.SpecialName]
        public string ReadRecord()
        {
            return null;
        }


        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        [System.Runtime.CompilerServices.SpecialName]
        public void SelectRecord(string res)
        {
        }


        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        [System.Runtime.CompilerServices.SpecialName]
        private void GetRecord(GridRowChangedType def)
        {
        }



        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public PageExpressionMapper()
        {
            this.InitializeComponent();
        }

        static PageExpressionMapper()
        {
            AdapterInfoModel.RunMapper();
        }


        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void AssetRecord(object spec, RoutedEventArgs reg)
        {
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public Nullable<bool> CancelRecord()
        {
            // IsNullOrEmpty counts a whitespace-only string such as "   " as text, so the dialog
            // opens showing only blanks; just null and zero-length strings take the else branch.
            if (String.IsNullOrEmpty(parserIssuer) == false)
            {
                Text_txt.Text = parserIssuer;

                // Blocks until the window closes and returns its DialogResult, which is null if
                // the window was closed without setting it.
                return ShowDialog();
            }
            else
            {

                GetRecord(GridRowChangedType.Close);
                // False rather than null, so a caller cannot tell this path from a dialog the user
                // closed with DialogResult false.
                return false;
            }
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void LoginRecord(object first, RoutedEventArgs token)
        {
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void SetRecord(object info, RoutedEventArgs pred)
        {
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void StopRecord(object item, RoutedEventArgs pol)
        {
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void CallRecord(object info, RoutedEventArgs cont)
        {
        }

        /// <summary>
        /// Close is explicitly numbered 3 and is the only member, so casting any other number
        /// yields an unnamed value.
        /// </summary>
        public enum GridRowChangedType
        {

            /// <summary>
            /// close the message box, but don't do anything
            /// </summary>
            Close = 3,
       }
    }
}
