/*
 * Status codes in sparse bands: 0–6, 20–23, 30–63, 100–101, and 1000, 1100, 1101 and 1110–1113.
 * Unknown, NotSet and Failed take -1, -2 and -3.
 */
namespace Logging
{
  public enum StatusCode
  {
    Code0 = 0,
    Code1 = 1,
    Code2 = 2,
    Code3 = 3,
    Code4 = 4,
    Code5 = 5,
    Code6 = 6,
    Code20 = 20,
    Code21 = 21,
    Code22 = 22,
    Code23 = 23,
    Code30 = 30,
    Code31 = 31,
    Code32 = 32,
    Code33 = 33,
    Code34 = 34,
    Code35 = 35,
    Code36 = 36,
    Code37 = 37,
    Code38 = 38,
    Code39 = 39,
    Code40 = 40,
    Code41 = 41,
    Code42 = 42,
    Code43 = 43,
    Code44 = 44,
    Code45 = 45,
    Code46 = 46,
    Code47 = 47,
    Code48 = 48,
    Code49 = 49,
    Code50 = 50,
    Code51 = 51,
    Code52 = 52,
    Code53 = 53,
    Code54 = 54,
    Code55 = 55,
    Code56 = 56,
    Code57 = 57,
    /// <summary>
    /// 58 is skipped, so Code57 is followed directly by Code59, and Enum.IsDefined returns false
    /// for 58.
    /// </summary>
    Code59 = 59,
    Code60 = 60,
    Code61 = 61,
    Code62 = 62,
    Code63 = 63,
    Code100 = 100,
    Code101 = 101,
    Code1000 = 1000,
    Code1100 = 1100,
    Code1101 = 1101,
    Code1110 = 1110,
    Code1111 = 1111,
    Code1112 = 1112,
    Code1113 = 1113,
    Unknown = -1,
    NotSet = -2,
    Failed = -3,
  }
}
