/*
 * Reads the RCDescriptionAttribute on an RC enum member by reflection and returns its description
 * or flags, with a hex message or RCFlags.Unknown as fallbacks when none is found.
 */
using System;

namespace Utils
{
    /// <summary>
    /// Various extentions for the RC class
    /// </summary>
    public static class RCExtensions
    {
        /// <summary>
        /// Returns the optional RCDescription description of the RC.
        /// </summary>
        public static string GetDescription(this RC rc)
        {
            RCDescriptionAttribute a = rc.GetRCD();
            if (a == null)
            {
                // X8 pads to eight uppercase hex digits, so value 5 gives "Unknown error code:
                // 0x00000005".
                return string.Format("Unknown error code: 0x{0:X8}", (uint)rc);
            }
            return a.Description;
        }

        /// <summary>
        /// Returns the optional RCDescription flags of the RC.
        /// </summary>
        public static RCFlags GetFlags(this RC rc)
        {
            RCDescriptionAttribute a = rc.GetRCD();
            if (a == null)
            {
                return RCFlags.Unknown;
            }
            return a.Flags;
        }

        private static RCDescriptionAttribute GetRCD(this RC rc)
        {
            // Any reflection exception is swallowed, so callers get the fallbacks instead of an
            // exception.
            try
            {
                var type = rc.GetType();
                // Null for values with no named member, which then fall through to null.
                string name = Enum.GetName(type, rc);
                if (name != null)
                {
                    // The enum member's attribute sits on its backing public static field.
                    var field = type.GetField(name);
                    if (field != null)
                    {
                        RCDescriptionAttribute customAttribute =
                            Attribute.GetCustomAttribute(field, typeof(RCDescriptionAttribute)) as
                                RCDescriptionAttribute;
                        if (customAttribute != null)
                        {
                            return customAttribute;
                        }
                    }
                }
            }
            catch
            {
            }
            return null;
        }
    }
}
