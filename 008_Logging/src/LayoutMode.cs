/*
 * Values are implicitly 0, 1 and 2 by position, so reordering the members changes the stored
 * numbers.
 */
namespace Logging
{
  public enum LayoutMode
  {
    Default,
    Horizontal,
    Vertical,
  }
}
