/*
 * Defines an application-type enumeration and a static class holding three fixed publisher text
 * constants.
 */
namespace Utils
{
    /// <summary>
    /// Numbering starts at one, so zero matches no member.
    /// </summary>
    public enum EApplicationType
    {
        atFree = 1,
        atTrial = 2,
        atCommerc = 3
    }

    public static class ZenbeZoConst
    {
        public const string zenbeZo_SIA = "© zenbeZo SIA 2019";
        public const string zenbeZo_SIA_short = "zenbeZo SIA";
        public const string zenbeZo_SIA_publisher = "zenbeZo_SIA";
    }   
}
