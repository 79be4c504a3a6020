/*
 * Extension methods that use reflection to read the ErrorDetailsAttribute on an ErrorCode enum
 * member and return its description or category. Fallbacks apply when the value has no named
 * member or the member has no attribute.
 */
using System;
using System.Reflection;

namespace Logging
{
    public static class ErrorCodeExtensions
    {
        public static string GetMessage(this ErrorCode code)
        {
            ErrorDetailsAttribute details;
            if ((details = GetDetails(code)) != null)
                return details.Description;
            // Values without details get a hex fallback text; for example, a code of 42 gives
            // "Unknown error code: 0x0000002A".
            return String.Format("Unknown error code: 0x{0:X8}", (uint)code);
        }

        public static ResultKind GetCategory(this ErrorCode code)
        {
            ErrorDetailsAttribute details;
            if ((details = GetDetails(code)) != null)
                return details.Category;
            // -1 is returned as a ResultKind value to signal that no category was found.
            return (ResultKind)(-1);
        }

        private static ErrorDetailsAttribute GetDetails(this ErrorCode code)
        {
            try
            {
                Type type = code.GetType();
                string name;
                MemberInfo[] members;
                // GetName returns null for values that match no named member, and any exception
                // below also ends in null.
                if ((name = System.Enum.GetName(type, code)) != null)
                    if ((members = type.GetMember(name)) != null)
                    {
                        object[] attributes = members[0].GetCustomAttributes(typeof(ErrorDetailsAttribute), false);
                        if ((attributes != null) && (attributes.Length > 0))
                            return (ErrorDetailsAttribute)attributes[0];
                    }
            }
            catch { }

            return null;
        }
    }
}
