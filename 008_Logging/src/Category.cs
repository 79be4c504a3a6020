/*
 * Three categories numbered 0 to 2; General is zero and thus the default.
 */
using System.Diagnostics.CodeAnalysis;
using System.ComponentModel;

namespace Logging
{
  public enum Category
  {
    General = 0,
    Specific = 1,
    Custom = 2,
  }
}
