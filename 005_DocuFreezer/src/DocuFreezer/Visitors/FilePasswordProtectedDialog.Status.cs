namespace DocuFreezer.Visitors
{
    /// <summary>The password prompt under the names Status calls it by (ParamVisitor).</summary>
    public partial class FilePasswordProtectedDialog
    {
        /// <summary>The prompt's answers: the values of UserChoice (Ok tries the entered password).</summary>
        public enum PropertyServiceAttribute
        {
            Skip = UserChoice.Skip,
            Close = UserChoice.Close,
            Ok = UserChoice.TryAgain,
        }

        /// <summary>The password-protected file.</summary>
        public void ChangeComparator(string fileName) { FileName = fileName; }

        /// <summary>Shows the prompt.</summary>
        public bool? DestroyComparator() { return Execute(); }

        public PropertyServiceAttribute InsertComparator() { return (PropertyServiceAttribute)Choice; }

        /// <summary>The password entered.</summary>
        public string ComputeComparator() { return Password; }
    }
}
