namespace System.Models
{
    /// <summary>
    /// Start-up hooks that the obfuscator put into static constructors. The runtime they prepared
    /// (decryption of the program's hidden strings and resources) is not rebuilt: hidden strings
    /// stay hidden. The hooks therefore set nothing up and never stop a start.
    /// </summary>
    internal static class AdapterInfoModel
    {
        internal static void RunMapper()
        {
        }

        internal static void FindMapper()
        {
        }
    }

    /// <summary>
    /// The obfuscator's third start-up hook; see AdapterInfoModel.
    /// </summary>
    internal static class InterpreterMapperWriter
    {
        internal static void AddRule()
        {
        }
    }
}
