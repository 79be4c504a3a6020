/*
 * Single-bit values from 1 to 2^20, plus one combined mask.
 */
namespace Logging
{
  public enum BitFlags
  {
    Bit0 = 1,
    Bit1 = 2,
    Bit2 = 4,
    Bit3 = 8,
    Bit4 = 16,
    Bit5 = 32,
    Bit6 = 64,
    Bit7 = 128,
    Bit8 = 256,
    Bit9 = 512,
    Bit10 = 1024,
    Bit11 = 2048,
    Bit12 = 4096,
    Bit13 = 8192,
    Bit14 = 16384,
    Bit15 = 32768,
    /// <summary>
    /// 61918 sets bits 1–4, 6–8 and 12–15, so Bit0, Bit5 and Bit9–Bit11 fall outside it.
    /// </summary>
    Mask = 61918,
    Bit16 = 65536,
    Bit17 = 131072,
    Bit18 = 262144,
    Bit19 = 524288,
    Bit20 = 1048576,
  }
}
