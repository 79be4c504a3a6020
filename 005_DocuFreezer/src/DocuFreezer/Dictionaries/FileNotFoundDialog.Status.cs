namespace DocuFreezer.Dictionaries
{
    /// <summary>The missing-source prompt under the names Status calls it by (SetterValueDic).</summary>
    public partial class FileNotFoundDialog
    {
        /// <summary>The prompt's answers: the values of UserChoice.</summary>
        public enum ExpressionComparator
        {
            Skip = UserChoice.Skip,
            Close = UserChoice.Close,
            Browse = UserChoice.Replace,
        }

        /// <summary>The missing file.</summary>
        public void RestartComparator(string fileName) { FileName = fileName; }

        /// <summary>Shows the prompt.</summary>
        public bool? SearchComparator() { return Execute(); }

        public ExpressionComparator PrintComparator() { return (ExpressionComparator)Choice; }

        /// <summary>The file the user picked instead (after Browse).</summary>
        public string CalcComparator() { return FileName; }
    }
}
