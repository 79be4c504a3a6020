/*
 * Split by sign: None is zero, Success through Skipped are 1 to 4, and Unknown through Error are
 * -1 to -4.
 */
namespace Logging
{
  public enum Outcome
  {
    None = 0,
    Success = 1,
    Partial = 2,
    Failure = 3,
    Skipped = 4,
    Unknown = -1,
    Cancelled = -2,
    Timeout = -3,
    Error = -4,
  }
}
