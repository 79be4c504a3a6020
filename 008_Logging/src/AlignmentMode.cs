/*
 * Alignment choices. None is -4142, so default(AlignmentMode), which is 0, matches no member.
 */
namespace Logging
{
  public enum AlignmentMode
  {
    None = -4142,
    Mode1 = 1,
    Mode16 = 16,
  }
}
