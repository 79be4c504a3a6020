/*
 * Default is zero, which is also the value of an unassigned field.
 */
namespace Logging
{
  public enum Option
  {
    Default = 0,
    Yes = 1,
    No = 2,
  }
}
