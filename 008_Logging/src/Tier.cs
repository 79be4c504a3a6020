/*
 * Lower is 1, Upper 2 and None -1; zero, the default, matches no member.
 */
namespace Logging
{
  public enum Tier
  {
    Lower = 1,
    Upper = 2,
    None = -1,
  }
}
