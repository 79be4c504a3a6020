/*
 * Named actions with explicit, unique numbers that are listed out of numeric order, so declaration
 * order says nothing about values.
 */
namespace Logging {
	public enum AttachmentAction {
		Ignore = 1,
		ExtractAndConvert = 129,
		Extract = 2,
		Convert = 3,
		Action131 = 131,
		Print = 67,
		Action4 = 4,
		Action132 = 132,
		Skip = 5,
		ExtractNested = 133,
		Copy = 6,
		Move = 7,
		Delete = 134,
		Rename = 8,
		Archive = 9,
		Compress = 10,
		Decompress = 11,
		Merge = 12,
		Ask = 63
	}
}
