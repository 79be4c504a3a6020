/*
 * Named compression codes with explicit or incremented numbers. No member is zero, so a default
 * value matches none, and NoCompression is -1.
 */
namespace Logging {
	public enum ImageCompression {
		Compression1 = 1,
		Compression2,
		Compression3,
		Compression4,
		Compression5,
		Compression6,
		Compression7,
		Compression8,
		Compression9,
		Compression10,
		Codec32010 = 32010,
		Codec32766 = 32766,
		Codec32771 = 32771,
		Codec32773 = 32773,
		Codec32809 = 32809,
		Codec32867 = 32867,
		Codec32895 = 32895,
		/// <summary>
		/// Unset members count up from the member before them: Codec32896 through Codec32898 follow
		/// 32895.
		/// </summary>
		Codec32896,
		Codec32897,
		Codec32898,
		Codec32908 = 32908,
		Codec32909,
		Codec32946 = 32946,
		Codec32947,
		Codec34661 = 34661,
		Codec34676 = 34676,
		Codec34677,
		Codec34712 = 34712,
		Codec34715 = 34715,
		Codec34713 = 34713,
		Codec34718 = 34718,
		Codec34719,
		Codec34720,
		Codec65000 = 65000,
		Codec65535 = 65535,
		NoCompression = -1
	}
}
