/*
 * Several small enums. OperationKind numbers one band from 100 to 110 and another from 200 to 222,
 * with Undefined at -1. The rest are status, quality, direction and mode values, several of which
 * leave zero unnamed or use negative numbers.
 */
namespace Logging
{
  public enum OperationKind
  {
    Word = 100,
    Excel = 101,
    Visio = 102,
    Outlook = 103,
    PowerPoint = 104,
    Publisher = 105,
    OneNote = 106,
    MsProject = 107,
    IExplorer = 108,
    WordPad = 109,
    Notepad = 110,
    AutoCad = 200,
    AcrobatReader = 201,
    Acrobat = 202,
    Inventor = 203,
    InventorView = 204,
    CorelDraw = 205,
    DesignReview = 206,
    EDrawings = 207,
    NuancePdf = 208,
    OpenOffice = 209,
    GhostScript = 210,
    SnapShotViewer = 211,
    MathCad = 212,
    MathCadPrime = 213,
    SolidEdge = 214,
    SolidWorks = 215,
    Chrome = 216,
    TrueView = 217,
    GhostPcl = 218,
    /// <summary>
    /// 220 is skipped between QT (219) and InDesign (221).
    /// </summary>
    QT = 219,
    InDesign = 221,
    Kompas = 222,
    Undefined = -1,
  }


  public enum InstallStatus
  {
    NotInstalled = 0,
    Unsupported = 1,
    Installed = 2,
  }


  public enum ExitState
  {
    /// <summary>
    /// All three exit states are negative and zero is unnamed, so default(ExitState) matches none.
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
    /// Quality skips 4 to 6; the numeric order still ranks the levels.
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
    /// Unknown sits far below the others at -999.
    /// </summary>
    Unknown = -999,
  }


  public enum Direction
  {
    Backward = -1,
    None = 0,
    Forward = 1,
  }


  public enum RenameCollisionMode
  {
    Overwrite = 0,
    Rename = 1,
    Skip = 2,
  }


  public enum Mode
  {
    Default = 0,
    Read = 1,
    Write = 2,
    /// <summary>
    /// ReadWrite is 3, which equals Read | Write (1 | 2), though the enum has no Flags attribute.
    /// </summary>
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
