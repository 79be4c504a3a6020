namespace Logging
{
  /// <summary>
  /// Error codes severity for concise categorization in logging.
  /// </summary>
  public enum ResultKind
  {
    /// <summary>
    /// Ok is 0, so default-initialised severity reads as Ok.
    /// </summary>
    Ok = 0,
    Info = 1,
    Inner = 2,
    InnerAlternate = 3,
    Suspended = 4,
    Error = 5,
    SevereError = 6,
    Critical = 7,
    /// <summary>
    /// Undefined is -1, which sorts below Ok in any numeric comparison.
    /// </summary>
    Undefined = -1,
  }
}
