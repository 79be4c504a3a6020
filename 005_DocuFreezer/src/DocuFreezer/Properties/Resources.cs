/*
 * Each property looks up the resource string of its own name through ResourceManager for the
 * class's Culture; a missing key gives null.
 */
namespace DocuFreezer.Properties
{
    /// <summary>The program's texts in Resources.resx that the windows read.</summary>
    internal partial class Resources
    {
        internal static string Exception => ResourceManager.GetString("Exception", Culture);
        internal static string Exception_when_sending_email => ResourceManager.GetString("Exception_when_sending_email", Culture);
        internal static string Program_Information => ResourceManager.GetString("Program_Information", Culture);
        internal static string Your_email_was_sent_successfully => ResourceManager.GetString("Your_email_was_sent_successfully", Culture);
    }
}
