using System.Runtime.CompilerServices;

// The tests hand TLCore job INIs as the window does (tests/TaskLauncher.Tests).
[assembly: InternalsVisibleTo("TaskLauncher.Tests")]
