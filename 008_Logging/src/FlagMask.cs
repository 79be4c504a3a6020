/*
 * 64-bit masks held as ulong: five single high bits, a series of Mask values, and All. Many Mask
 * values are a plain number below 2^32, while several add one or more of Bit59–Bit63 on top of
 * such a number.
 */
namespace Logging
{
  public enum FlagMask : ulong
  {
    /// <summary>
    /// Bit63 down to Bit59 are the top five bits, 2^63 to 2^59.
    /// </summary>
    Bit63 = 9223372036854775808ul,
    Bit62 = 4611686018427387904ul,
    Bit61 = 2305843009213693952ul,
    Bit60 = 1152921504606846976ul,
    Bit59 = 576460752303423488ul,
    Mask01 = 1246774599ul,
    /// <summary>
    /// Worked example: 10376293542875711046 = Bit63 (9223372036854775808) + Bit60
    /// (1152921504606846976) + 1414088262. Masking it with Bit63 or Bit60 is nonzero, while masking
    /// with Bit62 gives zero.
    /// </summary>
    Mask02 = 10376293542875711046ul,
    Mask03 = 14411518808781571616ul,
    Mask04 = 1347307296ul,
    Mask05 = 14411518808882562848ul,
    Mask06 = 1246644000ul,
    Mask07 = 1413955872ul,
    Mask08 = 1346590752ul,
    Mask09 = 10376293542606886944ul,
    Mask10 = 1112363040ul,
    Mask11 = 12682136552021968416ul,
    Mask12 = 12682136552156975904ul,
    Mask13 = 1346522400ul,
    Mask14 = 1346850080ul,
    Mask15 = 1347439904ul,
    Mask16 = 1346784544ul,
    Mask17 = 1346456864ul,
    Mask18 = 1212437065ul,
    Mask19 = 1247302176ul,
    Mask20 = 9223372038067276102ul,
    Mask21 = 1179670560ul,
    /// <summary>
    /// Mask22 carries Bit63 and Bit62 over a low part of 1095649568.
    /// </summary>
    Mask22 = 13835058056377813280ul,
    Mask23 = 9223372038083923744ul,
    Mask24 = 9223372037984440864ul,
    Mask25 = 10376293542590697504ul,
    Mask26 = 1346585632ul,
    Mask27 = 13835058056746126672ul,
    Mask28 = 1195724064ul,
    Mask29 = 1229342240ul,
    Mask30 = 1380012832ul,
    Mask31 = 1397180704ul,
    Mask32 = 1480740128ul,
    Mask33 = 1481657632ul,
    Mask34 = 1347634208ul,
    Mask35 = 1347637280ul,
    Mask36 = 1380730144ul,
    Mask37 = 1129665568ul,
    Mask38 = 1330921760ul,
    Mask39 = 1244810016ul,
    Mask40 = 1380013856ul,
    Mask41 = 1245858119ul,
    Mask42 = 9223372038100633394ul,
    Mask43 = 1346983968ul,
    Mask44 = 1380729120ul,
    Mask45 = 13835058056427425056ul,
    Mask46 = 1297305632ul,
    Mask47 = 1296122656ul,
    Mask48 = 1447641888ul,
    Mask49 = 1263485216ul,
    Mask50 = 1482114080ul,
    Mask51 = 1346650656ul,
    Mask52 = 1128352851ul,
    Mask53 = 10376293542858737184ul,
    Mask54 = 1397118752ul,
    Mask55 = 9223372038034967840ul,
    Mask56 = 1194532896ul,
    Mask57 = 1194598432ul,
    Mask58 = 10952754294994977601ul,
    Mask59 = 1146116128ul,
    Mask60 = 10376293542808601376ul,
    Mask61 = 1229147680ul,
    Mask62 = 9223372038000104224ul,
    Mask63 = 1163416096ul,
    Mask64 = 1145262624ul,
    Mask65 = 10376293542925583136ul,
    Mask66 = 1396921376ul,
    Mask67 = 1347965472ul,
    Mask68 = 1347834400ul,
    Mask69 = 1297372704ul,
    Mask70 = 9799832790505177940ul,
    /// <summary>
    /// Mask71 to Mask74 set Bit61 but not Bit63; for example, Mask71 = 2^61 + 1162892064.
    /// </summary>
    Mask71 = 2305843010376586016ul,
    Mask72 = 2305843010426914636ul,
    Mask73 = 2305843010678375968ul,
    Mask74 = 2305843010678572832ul,
    Mask75 = 12682136552072957984ul,
    /// <summary>
    /// All is 2^64 - 1 with every bit set, so ANDing any member with it returns that member
    /// unchanged.
    /// </summary>
    All = 18446744073709551615ul,
  }
}
