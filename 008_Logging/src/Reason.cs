/*
 * Reasons numbered 1 to 3 with Unknown at -1; zero matches no member.
 */
namespace Logging
{
  public enum Reason
  {
    First = 1,
    Second = 2,
    Third = 3,
    Unknown = -1,
  }
}
