/*
 * Off is zero and the default; On is one.
 */
namespace Logging
{
  public enum ToggleMode
  {
    Off = 0,
    On = 1,
  }
}
