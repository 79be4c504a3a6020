/*
 * Default is zero; Alternate is one.
 */
namespace Logging
{
  public enum Variant
  {
    Default = 0,
    Alternate = 1,
  }
}
