using System;
using DocuFreezer.Expressions;
using Utils.Localization;

namespace DocuFreezer.Stubs
{
    /// <summary>
    /// The summary after a run without failures, under the names Status calls it by
    /// (PageMapPage): the count and time, a button that opens the output folder, and whether the
    /// converted items are removed from the list.
    /// </summary>
    public partial class InterpreterWrapper
    {
        /// <summary>Files converted.</summary>
        public int watcherService
        {
            get { return _AttributeWrapper; }
            set { _AttributeWrapper = value; }
        }

        /// <summary>Time the run took.</summary>
        public TimeSpan _TokenService
        {
            get { return observerWrapper; }
            set { observerWrapper = value; }
        }

        /// <summary>Shows the summary; true when "Remove converted items" is ticked.</summary>
        public bool? CallSingleton()
        {
            int count = _AttributeWrapper;
            TimeSpan time = observerWrapper;
            m_IteratorWrapper.m_ScriptWrapper = (Owner as Status)?.OutFolder ?? "";
            Text_txt.Text = string.Format(T._("{0} file(s) successfully converted in {1:hh\\:mm\\:ss}."), count, time);
            m_IteratorWrapper.m_TemplateWrapper = Text_txt.Text;
            ShowDialog();
            return RemoveConvertedItems_cbx.IsChecked;
        }

        /// <summary>Shows a notice (its text) in this window.</summary>
        private void EffectUtils(ResItem item)
        {
            Text_txt.Text = item.Text;
            ShowDialog();
        }
    }
}
