namespace DocuFreezer.Shared
{
    /// <summary>The existing-combined-file prompt under the names Status calls it by.</summary>
    public partial class Tokenizer
    {
        /// <summary>The combined output file that exists already.</summary>
        public void SetProccesor(string fileName) { FileName = fileName; }

        /// <summary>Shows the prompt.</summary>
        public bool? CancelProccesor() { return Execute(); }

        /// <summary>The answer (Close when cancelled).</summary>
        public SPFILEMODE DefineProccesor() { return Mode; }
    }
}
