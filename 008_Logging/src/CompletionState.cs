/*
 * Zero is Unknown, so a default value reads as Unknown, and Failed is -1.
 */
namespace Logging{public
enum CompletionState{
Failed=-1,
Unknown=0,
Succeeded=1,
PartiallySucceeded=2,
}
}
