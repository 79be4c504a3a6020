/*
 * Action identifiers grouped into numeric bands: 0–6, 100–124, 200–210, and the single values
 * 1001, 1101 and 1201. None sits at -1, outside every band.
 */
namespace Logging
{
  public enum ActionKind
  {
    Action0 = 0,
    Action1 = 1,
    Action2 = 2,
    Action3 = 3,
    Action4 = 4,
    Action5 = 5,
    Action6 = 6,
    Action100 = 100,
    Action101 = 101,
    Action102 = 102,
    Action103 = 103,
    Action104 = 104,
    Action105 = 105,
    Action106 = 106,
    /// <summary>
    /// The 100–124 band skips 107 and 111. Casting those integers still yields an ActionKind, but
    /// Enum.IsDefined reports false for them.
    /// </summary>
    Action108 = 108,
    Action109 = 109,
    Action110 = 110,
    Action112 = 112,
    Action113 = 113,
    Action114 = 114,
    Action115 = 115,
    Action116 = 116,
    Action117 = 117,
    Action118 = 118,
    Action119 = 119,
    Action120 = 120,
    Action121 = 121,
    Action122 = 122,
    Action123 = 123,
    Action124 = 124,
    Action200 = 200,
    Action201 = 201,
    Action202 = 202,
    Action203 = 203,
    Action204 = 204,
    Action205 = 205,
    Action206 = 206,
    Action207 = 207,
    Action208 = 208,
    Action209 = 209,
    Action210 = 210,
    Action1001 = 1001,
    Action1101 = 1101,
    Action1201 = 1201,
    None = -1,
  }
}
