/*
 * Two polarities; Positive is zero and therefore the default.
 */
using System.Diagnostics.CodeAnalysis;

namespace Logging
{
  public enum Polarity
  {
    Positive = 0,
    Negative = 1,
  }
}
