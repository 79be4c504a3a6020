/*
 * Five sizing modes, 0 to 4; Normal is the default.
 */
namespace Logging
{
  public enum SizeMode
  {
    Normal = 0,
    Stretch = 1,
    AutoSize = 2,
    Center = 3,
    Zoom = 4,
  }
}
