namespace DocuFreezer.Writers
{
    /// <summary>
    /// Notifier interface for raising events.
    /// </summary>
    public interface EventIssuer
    {
        /// <summary>Display as a wizard page.</summary>
        EventIssuer ShowAsWizardPage();
    }
}

namespace System.Lists
{
    public interface Collection
    {
        /// <summary>Text value of the item.</summary>
        string Text { get; }

        /// <summary>
        /// Returns an int; the code gives no range or meaning for its value.
        /// </summary>
        int CompareConfiguration();
        int DestroyConfiguration();

        /// <summary>
        /// Both arguments are plain ints; callers must supply their own bounds checks.
        /// </summary>
        void UpdateConfiguration(int value_count, int selection_Position);
        /// <summary>
        /// Replaces length characters beginning at start with ReplaceWith.
        /// </summary>
        void Replace(int start, int length, string ReplaceWith);

        void AwakeConfiguration();
        void RemoveConfiguration();
    }
}
