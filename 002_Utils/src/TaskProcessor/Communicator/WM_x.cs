namespace TaskProcessor.Communicator
{
	/// <summary>
	/// The window messages between DataTransfer and TaskLauncher.exe (TaskLauncherCommon's
	/// WM_NOTIFY_OWNER_IAMREADY .. WM_RELEASE_ALL, 0x464 .. 0x467, and WM_COPYDATA).
	/// </summary>
	public enum WM_x
	{
		COPYDATA = 0x004A,
		ON_TL3_STARTED_MSG = 0x464,
		UNLOAD_msg = 0x465,
		IS_ALIVE = 0x466,
		COMPUTER_GO_AWAY = 0x467
	}

	/// <summary>TaskLauncher's replies to the status messages (HOW_ARE_YOU_REPLY).</summary>
	public enum WCS
	{
		ALIVE = 2018
	}
}
