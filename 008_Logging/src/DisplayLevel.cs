/*
 * Detail levels rising from None (zero, the default) through Basic to Full.
 */
namespace Logging
{
  public enum DisplayLevel
  {
    None = 0,
    Basic = 1,
    Full = 2,
  }
}
