/*
 * Names return-code severity levels as enum values that set only bits 28 to 30, with Success at
 * zero.
 */
namespace Utils
{
    internal enum RetcodeFlags
    {
        Success = 0x00000000,
        Info = 0x10000000,
        Internal = 0x20000000,
        Warning = 0x40000000,
        Error = 0x50000000,
        Critical = 0x60000000,
        Fatal = 0x70000000
    }
}
