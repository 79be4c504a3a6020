/*
 * Defines named unsigned 32-bit result codes: zero for success, one for a generic error, a long
 * run of specific codes with large explicit hexadecimal values, and two small values under a NoErr
 * prefix. Callers compare a returned value against these members by name. The static using import
 * lets code in this file name the members without the enum prefix.
 */
using System.Windows.Threading;
using static Utils.ERetcode;
namespace Utils
{
    /// <summary>
    /// Every member value here is below 0x80000000, so casting any of them to int gives the same
    /// positive number. For example, rc_PluginSettingsFileWriteError, 0x70675357, converts to int
    /// unchanged.
    /// </summary>
    public enum ERetcode : uint
	{  
        /// <summary>
        /// Zero is the default of any enum, so an unassigned ERetcode field or default(ERetcode)
        /// reads as rc_Ok.
        /// </summary>
        rc_Ok = 0,
	    /// <summary>
	    /// Apart from zero, this and the 0x1000 pair are the only small values. Every other member
	    /// is a large explicit constant.
	    /// </summary>
	    rc_Error = 1,	

	    /// <summary>
	    /// Each member from here on has its own explicit value rather than one assigned by
	    /// position, so inserting or reordering lines does not shift existing codes. A new member
	    /// needs a value not used by any other, because C# lets two names share a value and
	    /// ToString then reports only one of them.
	    /// </summary>
	    rc_UndefinedError = 0x55457272,	
	    rc_InternalError = 0x49457272,
        rc_UnsupportedFeature = 0x556E7346,
        rc_DisabledFeature = 0x44697346,
	    rc_ReadError = 0x52457272,	
	    rc_WriteError = 0x57457272,	
	    rc_OutOfMemory = 0x4F4D656D,	
        rc_InsufficientDiskSpace = 0x49445370,
	    rc_AccessDenied = 0x4143444E,	
	    rc_NotInitialized = 0x4E496E69,	
        rc_InvalidDataExchangePtr = 0x49444550,
	    rc_EmptyRange = 0x456D7452,	
	    rc_EmptyList = 0x456D744C,	
	    rc_InvalidParameter = 0x496E7650,	
	    rc_InvalidOperation = 0x496E764F,	
	    rc_BadNumberOfParameters = 0x4261644E,	
	    rc_UndefinedAction = 0x556E6441,	
	    rc_IncorrectPassword = 0x49507377,	
	    rc_NeedsPassword = 0x4E507377,	
	    rc_RejectNotEncryptFilePsw = 0x524E4546,	
	    rc_FileIsEncryptedButPageIsnt = 0x46494542,	
	    rc_DifferentPermission = 0x44696650,	
	    rc_BadData = 0x42616444,	
	    rc_BadOpen = 0x4261644F,	
        rc_UnsupportedWindowsVersion = 0x554E5756,
        rc_UnknownEncoding = 0x556E456E,
        rc_UnsupportedEncoding = 0x5564456E,
	    rc_ItemNotFound = 0x494E466E,	
	    rc_EndOfInputStream = 0x454F4953,	
	    rc_OutputStreamOverflow = 0x4F534F56,	
	    rc_ObjectBusy = 0x4F624279,	
	    rc_ProcessBusy = 0x50724275,	
	    rc_Cancel = 0x436E636C,	
	    rc_UserAbort = 0x41627274,	
	    rc_UserRetry = 0x52747279,	
	    rc_InputFileMissing = 0x49464D69,	
	    rc_AppendFileMissing = 0x41464D69,	
	    rc_FileNotExists = 0x464E4578,	
	    rc_FileAlreadyExists = 0x46414578,	
        rc_UnsupportedFileType = 0x55734654,
        rc_FileFormatNotSupported = 0x46464E53,
        rc_ArchiveFileFormatNotSupported = 0x41464E53,
        rc_ArchiveFileError = 0x41724645,
        rc_MaxFileSizeExceeded = 0x4D465345,
        rc_MaxFileSizeExceededAndTrunc = 0x4D534654,
        rc_InvalidFileSize = 0x4946537A,
	    rc_BadFilename = 0x42464E61,	
	    rc_FileIOError = 0x46494F45,	
	    rc_FileHasZeroLength = 0x46485A4C,	
	    rc_FileNotFound = 0x464E4644,	
	    rc_FilesNotFound = 0x46534E46,	
	    rc_FileAccessDenied = 0x46416344,	
	    rc_CantCreateFile = 0x43434669,	
	    rc_CantCreateOutputFolder = 0x43434F46,	
	    rc_CantCreateFolder = 0x4343466F,	
	    rc_InvalidStartFolder = 0x49535446,	
	    rc_FileLoadingFailed = 0x464C4661,	
	    rc_FileConvertingFailed = 0x46434661,	
	    rc_FileTypeDisabled = 0x46544469,	
	    rc_CopyFileFailed = 0x43464664,	
	    rc_InetError = 0x496E6545,	
	    rc_HttpError = 0x48747045,	
	    rc_FtpError = 0x46747045,	
	    rc_ConnectFailed = 0x436E466C,	
	    rc_GetEMailFailed = 0x464D4547,	
	    rc_SendEMailFailed = 0x464D4553,	
	    rc_ShellExecError = 0x53454572,	
	    rc_ExeLaunchError = 0x45784C45,	
	    rc_PrintError = 0x50726E45,	
	    rc_PrinterError = 0x50724572,	
	    rc_InvalidPrinterName = 0x49504E61,	
	    rc_OpenPrinterError = 0x4F504572,	
	    rc_NoPrintersFound = 0x4E507366,	
	    rc_SomeDocumentsPrintError = 0x53647045,	
	    rc_AllDocumentsPrintError = 0x41647045,	
	    rc_SetSelectedPrinterError = 0x53535045,	
	    rc_COMExcept = 0x436F6D45,	
        rc_COMServerLost = 0x436F6D53,
        rc_COMServerCreationFailed = 0x436F6D43,
        rc_COMServerConfigurationFailed = 0x436F6D47,
	    rc_CreateDispatchError = 0x44737045,	
	    rc_DDEError = 0x44646545,	
	    rc_QueueIsEmpty = 0x51497345,	

	    rc_ConditionIsFalse = 0x43494665,	
	    rc_ConditionIsTrue = 0x43495465,	
	    rc_LaunchScriptError = 0x4C537245,	
	    rc_ExecuteScriptError = 0x45537245,	
	    rc_SyntaxError = 0x53457272,	
	    /// <summary>
	    /// Despite its name this is a nonzero value, so a test such as rc == rc_Ok treats it as not
	    /// Ok. Code that accepts it as a success must check for it by name.
	    /// </summary>
	    rc_OkLoadedAnotherFilter = 0x4F6B4146,	
	    rc_ChangeFilter = 0x43466C74,	
        rc_ThumbnailMissing = 0x544D6973,
        rc_ThumbnailNotSupported = 0x544D6E73,
        rc_BadImageFile = 0x42616449,
        rc_BadImageThumbnail = 0x42616454,
        rc_ImageDataMissing = 0x49444D69,
        rc_BorderNotFound = 0x42724E66,
        rc_SolidBorderColor = 0x53427243,
        rc_SizeOrPositionMismatch = 0x534F504D,
        rc_IncompatibleAppVersion = 0x49417056,
        rc_UnsupportedAppVersion = 0x55417056,
        rc_UnsupportedOSVersion = 0x554F5356,
        rc_UnsupportedFormatForApp = 0x49464641,
        rc_ApplicationIsNotInstalled = 0x41704E49,
	    rc_BadFileList = 0x4261466C,	
	    rc_FileExtensionIsntInList = 0x46454949,	 
	    rc_FileListIsEmpty = 0x464C4945,	
	    rc_BadDocumentFile = 0x42614446,	
	    rc_UnsupportedDocumentType = 0x556E4454,	
	    rc_BadOrMissingSettingsFile = 0x424F4D53,	
	    rc_InvalidConversion = 0x49436E76,	
	    rc_ObjectIsOff = 0x4F494F66,	
	    rc_DocumentConversionError = 0x44636E45,	
	    rc_DeleteDocumentError = 0x44444572,	
	    rc_StampFileLoadingFailed = 0x53464C46,	
        rc_InstallationError = 0x49737445,
	    rc_NoPagesInRange = 0x4E504952,	
	    rc_FailedToLoadProductDll = 0x464C5044,	
	    rc_UnknownPlugin = 0x556E5067,	
	    rc_PluginLaunchError = 0x504C4572,	
	    rc_PluginTerminatedUnexpectedly = 0x50545579,	
	    rc_PluginMayBeDamaged = 0x504D4244,	
	    rc_PluginInternalError = 0x50674945,	
	    rc_PluginParametersError = 0x50675045,	
	    rc_PluginTimeout = 0x50675469,	
	    rc_PluginRestartRequest = 0x50525271,	
	    rc_FolderWatcherError = 0x466C5745,	
	    rc_QueueExtractError = 0x51454572,	
	    rc_AllActionsFailed = 0x4141466C,	
	    rc_SomeActionsFailed = 0x5341466C,	
	    rc_RulesChainBreakByCondition = 0x52434242,	
	    /// <summary>
	    /// These three share the rc_Warning_ prefix but are ordinary nonzero values. Nothing in the
	    /// type sets warnings apart from errors, so a caller that wants to treat them more
	    /// leniently has to list them explicitly.
	    /// </summary>
	    rc_Warning_RuleDisabled = 0x52446957,	
	    rc_Warning_RuleIdle = 0x5249646C,	
	    rc_Warning_RulePaused = 0x52537470,	
	    rc_MoveFromInputFolderError = 0x4D464946,	
	    rc_PluginSettingsFileReadError = 0x70675352,	
	    rc_PluginSettingsFileWriteError = 0x70675357,	
	    rc_RuleLoadError = 0x524C4572,	
	    rc_RulesListIsEmpty = 0x524C4945,
        rc_TaskProcInitFailed = 0x54504946,

        /// <summary>
        /// These two lie well below the large codes and above rc_Error. Code that treats only rc_Ok
        /// as success will see them as failures unless it tests for them.
        /// </summary>
        rc_NoErr_CallbackData = 0x1000,
	    rc_NoErr_NothingToDo = 0x1001,
	}
}
