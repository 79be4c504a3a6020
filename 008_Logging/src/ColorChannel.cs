/*
 * Red, Green and Blue take 1, 2 and 3 by increment, and Alpha is 255.
 */
namespace Logging {
	public enum ColorChannel {
		Red = 1,
		Green,
		Blue,
		Alpha = 255
	}
}
