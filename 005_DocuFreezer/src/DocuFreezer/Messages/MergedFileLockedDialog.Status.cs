namespace DocuFreezer.Messages
{
    /// <summary>The locked-PDF prompt under the names Status calls it by.</summary>
    public partial class MergedFileLockedDialog
    {
        /// <summary>The PDF file to append to.</summary>
        public void DeleteComparator(string fileName) { FileName = fileName; }

        /// <summary>Shows the prompt.</summary>
        public bool? IncludeComparator() { return Execute(); }

        /// <summary>True when the user asked to try again.</summary>
        public bool ReadComparator() { return Retry; }
    }
}
