/*
 * Bucket selector stored as ulong; None is zero and so is the default.
 */
namespace Logging
{
  public enum Bucket : ulong
  {
    None = 0ul,
    First = 1ul,
    Second = 2ul,
  }
}
