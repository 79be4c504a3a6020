/*
 * Marker byte values 192–207 and 247, with None at -1.
 */
namespace Logging
{
  public enum ByteMarker
  {
    Sof0 = 192,
    Sof1 = 193,
    Sof2 = 194,
    Sof3 = 195,
    Sof5 = 197,
    Sof6 = 198,
    Sof7 = 199,
    Sof9 = 201,
    Sof10 = 202,
    Sof11 = 203,
    Sof13 = 205,
    Sof14 = 206,
    Sof15 = 207,
    Sof55 = 247,
    /// <summary>
    /// The Alt names repeat the Sof values, so ToString on such a value may print either name.
    /// </summary>
    AltSof0 = 192,
    AltSof1 = 193,
    AltSof2 = 194,
    AltSof3 = 195,
    AltSof5 = 197,
    AltSof6 = 198,
    AltSof7 = 199,
    AltSof9 = 201,
    AltSof10 = 202,
    AltSof11 = 203,
    AltSof13 = 205,
    AltSof14 = 206,
    AltSof15 = 207,
    AltSof55 = 247,
    None = -1,
  }
}
