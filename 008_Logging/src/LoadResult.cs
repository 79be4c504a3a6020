/*
 * Success is zero, so a default value reads as Success, and Unknown is -1.
 */
namespace Logging {
	public enum LoadResult : int {
		Success,
		Warning,
		Error,
		Unknown = -1
	}
}
