namespace Logging
{
  /// <summary>
  /// Zero is not defined, so a default OperationKind is not a valid operation.
  /// </summary>
  public enum OperationKind
  {
    Operation100 = 100,
    Operation101 = 101,
    Operation102 = 102,
    Operation103 = 103,
    Operation104 = 104,
    Operation105 = 105,
    Operation106 = 106,
    Operation107 = 107,
    Operation108 = 108,
    Operation109 = 109,
    Operation110 = 110,
    Operation200 = 200,
    Operation201 = 201,
    Operation202 = 202,
    Operation203 = 203,
    Operation204 = 204,
    Operation205 = 205,
    Operation206 = 206,
    Operation207 = 207,
    Operation208 = 208,
    Operation209 = 209,
    Operation210 = 210,
    Operation211 = 211,
    Operation212 = 212,
    Operation213 = 213,
    Operation214 = 214,
    Operation215 = 215,
    Operation216 = 216,
    Operation217 = 217,
    Operation218 = 218,
    Operation219 = 219,
    Operation221 = 221,
    Operation222 = 222,
    /// <summary>
    /// Undefined is -1 and is the only negative member.
    /// </summary>
    Undefined = -1,
  }


  public enum Priority
  {
    Low = 0,
    Normal = 1,
    High = 2,
  }


  public enum ExitState
  {
    /// <summary>
    /// Every member is negative, so the default value, 0, is none of them.
    /// </summary>
    Completed = -1,
    Cancelled = -2,
    Failed = -3,
  }


  public enum Phase
  {
    Start = 0,
    Running = 1,
    Finished = 2,
  }


  public enum Quality
  {
    Lowest = 0,
    Low = 1,
    Medium = 2,
    High = 3,
    /// <summary>
    /// Higher jumps to 7, so the values are not contiguous.
    /// </summary>
    Higher = 7,
    Highest = 8,
  }


  public enum FailureCode
  {
    General = -1,
    NotFound = -2,
    AccessDenied = -3,
    Timeout = -4,
    /// <summary>
    /// Unknown is -999, well apart from the small negative codes.
    /// </summary>
    Unknown = -999,
  }


  public enum Direction
  {
    Backward = -1,
    None = 0,
    Forward = 1,
  }


  public enum Alignment
  {
    Near = 0,
    Center = 1,
    Far = 2,
  }


  public enum Mode
  {
    Default = 0,
    Read = 1,
    Write = 2,
    ReadWrite = 3,
  }


  public enum Step
  {
    First = 1,
    Second = 2,
    Third = 3,
  }


  public enum Region
  {
    None = 0,
    Top = 1,
    Bottom = 2,
    Left = 3,
    Right = 4,
    Center = 5,
  }


  public enum Target
  {
    Default = 0,
    Primary = 1,
    Secondary = 2,
    All = 3,
  }
}
