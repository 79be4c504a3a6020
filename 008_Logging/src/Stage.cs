/*
 * Stages 0, 1 and 2, then Final at 8, leaving 3 to 7 unnamed.
 */
namespace Logging
{
  public enum Stage
  {
    None = 0,
    First = 1,
    Second = 2,
    Final = 8,
  }
}
