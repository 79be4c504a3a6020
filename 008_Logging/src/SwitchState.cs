/*
 * Two states: Off is zero and the default, and On is one.
 */
namespace Logging
{
  public enum SwitchState
  {
    Off = 0,
    On = 1,
  }
}
