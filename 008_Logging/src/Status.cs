/*
 * Run states 0 to 2 with Unknown at -1; Idle is the default.
 */
using System.Xml.Serialization;
using System.Diagnostics.CodeAnalysis;

namespace Logging
{
  public enum Status
  {
    Idle = 0,
    Running = 1,
    Done = 2,
    Unknown = -1,
  }
}
