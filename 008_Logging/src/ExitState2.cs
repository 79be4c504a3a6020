namespace Logging{public
enum ExitState2{
/// <summary>
/// Failure is negative; zero means no result was recorded.
/// </summary>
Failed=-1,
Unknown=0,
Succeeded=1,
PartiallySucceeded=2,
}
}
