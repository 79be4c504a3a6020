/*
 * Character-set identifiers, all within 0–255 so each fits one byte. Ansi is zero and the default,
 * and most byte values are unnamed.
 */
namespace Logging
{
  public enum ColorMode
  {
    Ansi = 0,
    Default = 1,
    Symbol = 2,
    Mac = 77,
    ShiftJis = 128,
    Hangul = 129,
    Johab = 130,
    Gb2312 = 134,
    ChineseBig5 = 136,
    Greek = 161,
    Turkish = 162,
    Vietnamese = 163,
    Hebrew = 177,
    Arabic = 178,
    Baltic = 186,
    Russian = 204,
    Thai = 222,
    EastEurope = 238,
    Oem = 255,
  }
}
