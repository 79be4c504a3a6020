/*
 * Kinds numbered 0 to 4 plus Unknown at -1; None is the default.
 */
namespace Logging
{
  public enum Kind
  {
    None = 0,
    First = 1,
    Second = 2,
    Third = 3,
    Fourth = 4,
    Unknown = -1,
  }
}
