/*
 * Sort orders numbered 0 to 5 with Undefined at -1; Default is zero.
 */
namespace Logging
{
  public enum OrderMode
  {
    Default = 0,
    ByName = 1,
    ByDate = 2,
    BySize = 3,
    ByType = 4,
    Custom = 5,
    Undefined = -1,
  }
}
