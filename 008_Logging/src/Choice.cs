/*
 * Three choices numbered 1 to 3 and None at -1; zero matches no member.
 */
namespace Logging
{
  public enum Choice
  {
    First = 1,
    Second = 2,
    Third = 3,
    None = -1,
  }
}
