/*
 * Both signals are negative, -1 and -2, so the default value 0 names neither.
 */
namespace Logging
{
  public enum Signal
  {
    Start = -1,
    Stop = -2,
  }
}
