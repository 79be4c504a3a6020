namespace DocuFreezer.Containers
{
    /// <summary>
    /// Start-up hooks that the obfuscator put into static constructors and window code. The
    /// runtime they prepared (decryption of the program's hidden strings and resources) is not
    /// rebuilt: hidden strings stay hidden, and no decoder is written. The hooks therefore set
    /// nothing up and never stop a start.
    /// </summary>
    internal static class CandidateParser
    {
        internal static void InitMock()
        {
        }

        internal static void MapMock()
        {
        }

        internal static void ManageMock()
        {
        }
    }
}
