/*
 * 128 and 64 are distinct single bits, so bitwise OR can combine them.
 */
namespace Logging {
	public enum PrintFlag {
		FlagA = 128,
		FlagB = 64
	}
}
