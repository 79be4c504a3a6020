using System;

namespace Logging
{
  /// <summary>
  /// Members are reported and stored as raw uint values, so existing numbers must never change;
  /// only the names can be renamed safely.
  /// </summary>
  public enum ErrorCode : uint
  {
    /// <summary>
    /// Zero is the success code and the default of an uninitialised ErrorCode field, so a result
    /// nobody set reads as Ok.
    /// </summary>
    [ErrorDetails("Ok", ResultKind.Ok)]
    Ok = 0u, // Ok
    /// <summary>
    /// The Info and Inner codes sit just above 4096, well below the large error values, so a small
    /// number signals a non-failure result.
    /// </summary>
    [ErrorDetails("Info:Nothing to do", ResultKind.Info)]
    InfoNothingToDo = 4097u, // Info:Nothing to do
    /// <summary>
    /// ResultKind.Inner marks codes passed between internal steps rather than shown as failures.
    /// </summary>
    [ErrorDetails("Inner:NoErr CallbackData", ResultKind.Inner)]
    InnerNoErrCallbackData = 4096u, // Inner:NoErr CallbackData
    [ErrorDetails("Inner:OkLoadedAnotherFilter", ResultKind.Inner)]
    InnerOkLoadedAnotherFilter = 1332429126u, // Inner:OkLoadedAnotherFilter
    [ErrorDetails("Inner:ChangeFilter", ResultKind.Inner)]
    InnerChangeFilter = 1128688756u, // Inner:ChangeFilter
    /// <summary>
    /// GeneralError is the only error below 4096, which keeps 1 free as a catch-all failure value.
    /// </summary>
    [ErrorDetails("General error", ResultKind.Error)]
    GeneralError = 1u, // General error
    [ErrorDetails("Undefined error", ResultKind.Error)]
    UndefinedError = 1430614642u, // Undefined error
    [ErrorDetails("Internal error", ResultKind.Error)]
    InternalError = 1229288050u, // Internal error
    [ErrorDetails("Unsupported feature", ResultKind.Error)]
    UnsupportedFeature = 1433301830u, // Unsupported feature
    [ErrorDetails("Not implemented yet", ResultKind.Error)]
    NotImplemented = 1316243801u, // Not implemented yet
    [ErrorDetails("Disabled feature", ResultKind.Error)]
    DisabledFeature = 1147761478u, // Disabled feature
    [ErrorDetails("Read error", ResultKind.Error)]
    ReadError = 1380282994u, // Read error
    [ErrorDetails("Write error", ResultKind.Error)]
    WriteError = 1464169074u, // Write error
    [ErrorDetails("Out of memory", ResultKind.Error)]
    OutOfMemory = 1330472301u, // Out of memory
    [ErrorDetails("Insufficient disk space", ResultKind.Error)]
    InsufficientDiskSpace = 1229214576u, // Insufficient disk space
    [ErrorDetails("Access denied", ResultKind.Error)]
    AccessDenied = 1094927438u, // Access denied
    [ErrorDetails("Not initialized", ResultKind.Error)]
    NotInitialized = 1313435241u, // Not initialized
    [ErrorDetails("Invalid data exchange ptr", ResultKind.Error)]
    InvalidDataExchangePtr = 1229210960u, // Invalid data exchange ptr
    [ErrorDetails("Empty range", ResultKind.Error)]
    EmptyRange = 1164801106u, // Empty range
    [ErrorDetails("Empty list", ResultKind.Error)]
    EmptyList = 1164801100u, // Empty list
    [ErrorDetails("Invalid parameter", ResultKind.Error)]
    InvalidParameter = 1231976016u, // Invalid parameter
    /// <summary>
    /// Unlike the other entries, this message spells out when the code applies, so the displayed
    /// text is longer.
    /// </summary>
    [ErrorDetails("InvalidOperation: when a method call is invalid for the object's current state", ResultKind.Error)]
    InvalidOperation = 1231976015u, // InvalidOperation: when a method call is invalid for the object's current state
    [ErrorDetails("Bad number of parameters", ResultKind.Error)]
    BadParameterCount = 1113678926u, // Bad number of parameters
    [ErrorDetails("Undefined action", ResultKind.Error)]
    UndefinedAction = 1433297985u, // Undefined action
    [ErrorDetails("Incorrect password", ResultKind.Error)]
    IncorrectPassword = 1230009207u, // Incorrect password
    [ErrorDetails("Needs password", ResultKind.Error)]
    NeedsPassword = 1313895287u, // Needs password
    [ErrorDetails("Reject not encrypt file password", ResultKind.Error)]
    RejectNotEncryptFilePassword = 1380861254u, // Reject not encrypt file password
    [ErrorDetails("Barcode/QR code content is empty", ResultKind.Error)]
    BarcodeContentEmpty = 1111705925u, // Barcode/QR code content is empty
    [ErrorDetails("File is encrypted but page isn't", ResultKind.Error)]
    FileEncryptedPageNotEncrypted = 1179206978u, // File is encrypted but page isn't
    [ErrorDetails("Different permission", ResultKind.Error)]
    DifferentPermission = 1147758160u, // Different permission
    [ErrorDetails("Bad data", ResultKind.Error)]
    BadData = 1113678916u, // Bad data
    [ErrorDetails("CRC error", ResultKind.Error)]
    CrcError = 1128612690u, // CRC error
    [ErrorDetails("Bad open", ResultKind.Error)]
    BadOpen = 1113678927u, // Bad open
    [ErrorDetails("Unsupported windows version", ResultKind.Error)]
    UnsupportedWindowsVersion = 1431197526u, // Unsupported windows version
    [ErrorDetails("Unknown encoding", ResultKind.Error)]
    UnknownEncoding = 1433290094u, // Unknown encoding
    [ErrorDetails("Unsupported encoding", ResultKind.Error)]
    UnsupportedEncoding = 1432634734u, // Unsupported encoding
    [ErrorDetails("Item not found", ResultKind.Error)]
    ItemNotFound = 1229866606u, // Item not found
    [ErrorDetails("End of input stream", ResultKind.Error)]
    EndOfInputStream = 1162824019u, // End of input stream
    [ErrorDetails("Output stream overflow", ResultKind.Error)]
    OutputStreamOverflow = 1330859862u, // Output stream overflow
    [ErrorDetails("Object busy", ResultKind.Error)]
    ObjectBusy = 1331839609u, // Object busy
    [ErrorDetails("Process busy", ResultKind.Error)]
    ProcessBusy = 1349665397u, // Process busy
    [ErrorDetails("Cancel", ResultKind.Error)]
    Cancel = 1131307884u, // Cancel
    [ErrorDetails("User abort", ResultKind.Error)]
    UserAbort = 1096970868u, // User abort
    [ErrorDetails("User retry", ResultKind.Error)]
    UserRetry = 1383363193u, // User retry
    [ErrorDetails("Input file(s) missing", ResultKind.Error)]
    InputFilesMissing = 1229344105u, // Input file(s) missing
    [ErrorDetails("Append file(s) missing", ResultKind.Error)]
    AppendFilesMissing = 1095126377u, // Append file(s) missing
    [ErrorDetails("File not exists", ResultKind.Error)]
    FileNotExists = 1179534712u, // File not exists
    [ErrorDetails("File already exists", ResultKind.Error)]
    FileAlreadyExists = 1178682744u, // File already exists
    [ErrorDetails("Unsupported file type", ResultKind.Error)]
    UnsupportedFileType = 1433618004u, // Unsupported file type
    [ErrorDetails("File format not supported", ResultKind.Error)]
    FileFormatNotSupported = 1179012691u, // File format not supported
    [ErrorDetails("Archive file format not supported", ResultKind.Error)]
    ArchiveFormatNotSupported = 1095126611u, // Archive file format not supported
    [ErrorDetails("Archive file error", ResultKind.Error)]
    ArchiveCorruptOrEmpty = 1098008133u, // Archive file error
    [ErrorDetails("Archive file is corrupt or empty", ResultKind.Error)]
    ArchiveFileCorrupt = 1095123781u, // Archive file is corrupt or empty
    [ErrorDetails("Maximum file size exceeded", ResultKind.Error)]
    MaxFileSizeExceeded = 1296454469u, // Maximum file size exceeded
    [ErrorDetails("Maximum file size exceeded & truncated", ResultKind.Error)]
    MaxFileSizeTruncated = 1297303124u, // Maximum file size exceeded & truncated
    [ErrorDetails("Invalid file size", ResultKind.Error)]
    InvalidFileSize = 1229345658u, // Invalid file size
    [ErrorDetails("Bad filename", ResultKind.Error)]
    BadFilename = 1111903841u, // Bad filename
    [ErrorDetails("File IO error", ResultKind.Error)]
    FileIoError = 1179209541u, // File IO error
    [ErrorDetails("File has zero length", ResultKind.Error)]
    FileHasZeroLength = 1179146828u, // File has zero length
    [ErrorDetails("File not found", ResultKind.Error)]
    FileNotFound = 1179534916u, // File not found
    [ErrorDetails("Files not found, RCFlags.Error", ResultKind.Error)]
    FilesNotFoundRcFlagsError = 1179864646u, // Files not found, RCFlags.Error
    [ErrorDetails("File access denied", ResultKind.Error)]
    FileAccessDenied = 1178690372u, // File access denied
    [ErrorDetails("File is locked", ResultKind.Error)]
    FileIsLocked = 1179208811u, // File is locked
    [ErrorDetails("Can't create file", ResultKind.Error)]
    CantCreateFile = 1128482409u, // Can't create file
    [ErrorDetails("Can't create log file", ResultKind.Error)]
    CantCreateLogFile = 1128483910u, // Can't create log file
    [ErrorDetails("Can't create output folder", ResultKind.Error)]
    CantCreateOutputFolder = 1128484678u, // Can't create output folder
    [ErrorDetails("Can't create folder", ResultKind.Error)]
    CantCreateFolder = 1128482415u, // Can't create folder
    [ErrorDetails("for IMAP folders etc...", ResultKind.Error)]
    ImapFolderError = 1230197830u, // for IMAP folders etc...
    [ErrorDetails("File loading failed", ResultKind.Error)]
    FileLoadingFailed = 1179403873u, // File loading failed
    [ErrorDetails("File saving failed", ResultKind.Error)]
    FileSavingFailed = 1179862625u, // File saving failed
    [ErrorDetails("File converting failed", ResultKind.Error)]
    FileConvertingFailed = 1178814049u, // File converting failed
    [ErrorDetails("File type disabled", ResultKind.Error)]
    FileTypeDisabled = 1179927657u, // File type disabled
    [ErrorDetails("Copy file failed", ResultKind.Error)]
    CopyFileFailed = 1128679012u, // Copy file failed
    [ErrorDetails("Internet error", ResultKind.Error)]
    InternetError = 1231971653u, // Internet error
    [ErrorDetails("Http error", ResultKind.Error)]
    HttpError = 1215590469u, // Http error
    [ErrorDetails("Ftp error", ResultKind.Error)]
    FtpError = 1182036037u, // Ftp error
    [ErrorDetails("Connect failed", ResultKind.Error)]
    ConnectFailed = 1131300460u, // Connect failed
    [ErrorDetails("Get Email failed", ResultKind.Error)]
    GetEmailFailed = 1179469127u, // Get Email failed
    [ErrorDetails("Send Email failed", ResultKind.Error)]
    SendEmailFailed = 1179469139u, // Send Email failed
    [ErrorDetails("Email action failed", ResultKind.Error)]
    EmailActionFailed = 1162690886u, // Email action failed
    [ErrorDetails("Shell exec error", ResultKind.Error)]
    ShellExecError = 1397048690u, // Shell exec error
    [ErrorDetails("Exe launch error", ResultKind.Error)]
    ExeLaunchError = 1165511749u, // Exe launch error
    [ErrorDetails("Print error", ResultKind.Error)]
    PrintError = 1349676613u, // Print error
    [ErrorDetails("Printer error", ResultKind.Error)]
    PrinterError = 1349666162u, // Printer error
    [ErrorDetails("Invalid printer name", ResultKind.Error)]
    InvalidPrinterName = 1229999713u, // Invalid printer name
    [ErrorDetails("Open printer error", ResultKind.Error)]
    OpenPrinterError = 1330660722u, // Open printer error
    [ErrorDetails("No printers found", ResultKind.Error)]
    OpenPrinterFailed = 1313895270u, // No printers found
    [ErrorDetails("Some documents print error", ResultKind.Error)]
    SomeDocumentsPrintError = 1399091269u, // Some documents print error
    [ErrorDetails("All documents print error", ResultKind.Error)]
    AllDocumentsPrintError = 1097101381u, // All documents print error
    [ErrorDetails("Set selected printer error", ResultKind.Error)]
    SetSelectedPrinterError = 1397968965u, // Set selected printer error
    [ErrorDetails("COM exception", ResultKind.Error)]
    ComException = 1131375941u, // COM exception
    [ErrorDetails("COM Server lost", ResultKind.Error)]
    ComServerLost = 1131375955u, // COM Server lost
    [ErrorDetails("COM Server creation failed", ResultKind.Error)]
    ComServerCreationFailed = 1131375939u, // COM Server creation failed
    [ErrorDetails("COM Server configuration failed", ResultKind.Error)]
    ComServerConfigurationFailed = 1131375943u, // COM Server configuration failed
    [ErrorDetails("Create dispatch error", ResultKind.Error)]
    CreateDispatchError = 1148416069u, // Create dispatch error
    [ErrorDetails("DDE error", ResultKind.Error)]
    DdeError = 1147430213u, // DDE error
    [ErrorDetails("Queue is empty", ResultKind.Error)]
    QueueIsEmpty = 1363768133u, // Queue is empty
    [ErrorDetails("Condition is false", ResultKind.Error)]
    ConditionIsFalse = 1128875621u, // Condition is false
    [ErrorDetails("Condition is true", ResultKind.Error)]
    ConditionIsTrue = 1128879205u, // Condition is true
    [ErrorDetails("Launch script error", ResultKind.Error)]
    LaunchScriptError = 1280537157u, // Launch script error
    [ErrorDetails("Execute script error", ResultKind.Error)]
    ExecuteScriptError = 1163096645u, // Execute script error
    [ErrorDetails("Syntax error", ResultKind.Error)]
    SyntaxError = 1397060210u, // Syntax error
    [ErrorDetails("Thumbnail missing", ResultKind.Error)]
    ThumbnailMissing = 1414359411u, // Thumbnail missing
    [ErrorDetails("Thumbnail not supported", ResultKind.Error)]
    ThumbnailNotSupported = 1414360691u, // Thumbnail not supported
    [ErrorDetails("Bad image file", ResultKind.Error)]
    BadImageFile = 1113678921u, // Bad image file
    [ErrorDetails("Bad image thumbnail", ResultKind.Error)]
    BadImageThumbnail = 1113678932u, // Bad image thumbnail
    [ErrorDetails("Image data missing", ResultKind.Error)]
    ImageDataMissing = 1229213033u, // Image data missing
    [ErrorDetails("Rasterization error", ResultKind.Error)]
    RasterizationError = 1382106482u, // Rasterization error
    [ErrorDetails("Get page info failed", ResultKind.Error)]
    GetPageInfoFailed = 1196443974u, // Get page info failed
    [ErrorDetails("Border not found", ResultKind.Error)]
    BorderNotFound = 1114787430u, // Border not found
    [ErrorDetails("Solid border color", ResultKind.Error)]
    SolidBorderColor = 1396863555u, // Solid border color
    [ErrorDetails("Size or position mismatch", ResultKind.Error)]
    SizeOrPositionMismatch = 1397706829u, // Size or position mismatch
    [ErrorDetails("Invalid watermark", ResultKind.Error)]
    InvalidWatermark = 1230467691u, // Invalid watermark
    [ErrorDetails("Incompatible app version", ResultKind.Error)]
    IncompatibleAppVersion = 1229025366u, // Incompatible app version
    [ErrorDetails("Unsupported app version", ResultKind.Error)]
    UnsupportedAppVersion = 1430351958u, // Unsupported app version
    [ErrorDetails("Unsupported OS version", ResultKind.Error)]
    UnsupportedOsVersion = 1431262038u, // Unsupported OS version
    [ErrorDetails("Unsupported format for app", ResultKind.Error)]
    UnsupportedFormatForApp = 1229342273u, // Unsupported format for app
    [ErrorDetails("Application is not installed", ResultKind.Error)]
    ApplicationNotInstalled = 1097879113u, // Application is not installed
    [ErrorDetails("Bad file list", ResultKind.Error)]
    BadFileList = 1113671276u, // Bad file list
    [ErrorDetails("File extension isn't in list", ResultKind.Error)]
    FileExtensionNotInList = 1178945865u, // File extension isn't in list
    [ErrorDetails("File list is empty", ResultKind.Error)]
    FileListIsEmpty = 1179404613u, // File list is empty
    [ErrorDetails("Extract embedded file list error", ResultKind.Error)]
    ExtractEmbeddedFileListError = 1162234949u, // Extract embedded file list error
    [ErrorDetails("Bad document file", ResultKind.Error)]
    BadDocumentFile = 1113670726u, // Bad document file
    [ErrorDetails("Unsupported document type", ResultKind.Error)]
    UnsupportedDocumentType = 1433289812u, // Unsupported document type
    [ErrorDetails("Bad or missing settings file", ResultKind.Error)]
    BadOrMissingSettingsFile = 1112493395u, // Bad or missing settings file
    [ErrorDetails("Invalid conversion", ResultKind.Error)]
    InvalidConversion = 1229155958u, // Invalid conversion
    [ErrorDetails("Impossible operation", ResultKind.Error)]
    ImpossibleOperation = 1229803599u, // Impossible operation
    [ErrorDetails("Object is off", ResultKind.Error)]
    ObjectIsOff = 1330204518u, // Object is off
    [ErrorDetails("Document conversion error", ResultKind.Error)]
    DocumentConversionError = 1147366981u, // Document conversion error
    [ErrorDetails("Delete document error", ResultKind.Error)]
    DeleteDocumentError = 1145324914u, // Delete document error
    [ErrorDetails("Stamp file loading failed", ResultKind.Error)]
    StampFileLoadingFailed = 1397115974u, // Stamp file loading failed
    [ErrorDetails("Installation error", ResultKind.Error)]
    InstallationError = 1232303173u, // Installation error
    [ErrorDetails("No pages in range", ResultKind.Error)]
    NoPagesInRange = 1313884498u, // No pages in range
    [ErrorDetails("Invalid page range", ResultKind.Error)]
    InvalidPageRange = 1230000711u, // Invalid page range
    [ErrorDetails("Unknown or disabled helper", ResultKind.Error)]
    UnknownOrDisabledHelper = 1431258184u, // Unknown or disabled helper
    [ErrorDetails("Unknown plugin", ResultKind.Error)]
    UnknownPlugin = 1433292903u, // Unknown plugin
    [ErrorDetails("Plugin launch error", ResultKind.Error)]
    PluginLaunchError = 1347175794u, // Plugin launch error
    [ErrorDetails("Plugin terminated unexpectedly", ResultKind.Error)]
    PluginTerminatedUnexpectedly = 1347704185u, // Plugin terminated unexpectedly
    [ErrorDetails("Plugin may be damaged", ResultKind.Error)]
    PluginMayBeDamaged = 1347240516u, // Plugin may be damaged
    [ErrorDetails("Plugin internal error", ResultKind.Error)]
    PluginInternalError = 1348946245u, // Plugin internal error
    [ErrorDetails("Plugin parameters error", ResultKind.Error)]
    PluginParametersError = 1348948037u, // Plugin parameters error
    [ErrorDetails("Plugin timeout", ResultKind.Error)]
    PluginTimeout = 1348949097u, // Plugin timeout
    [ErrorDetails("Plugin restart request", ResultKind.Error)]
    PluginRestartRequest = 1347572337u, // Plugin restart request
    [ErrorDetails("Folder watcher error", ResultKind.Error)]
    FolderWatcherError = 1181505349u, // Folder watcher error
    [ErrorDetails("Queue extract error", ResultKind.Error)]
    QueueExtractError = 1363494258u, // Queue extract error
    [ErrorDetails("All actions failed", ResultKind.Error)]
    AllActionsFailed = 1094796908u, // All actions failed
    [ErrorDetails("Some actions failed", ResultKind.Error)]
    SomeActionsFailed = 1396786796u, // Some actions failed
    [ErrorDetails("Rules chain break by condition", ResultKind.Error)]
    RulesChainBreakByCondition = 1380139586u, // Rules chain break by condition
    [ErrorDetails("Move from input folder error", ResultKind.Error)]
    MoveFromInputFolderError = 1296451910u, // Move from input folder error
    [ErrorDetails("Plugin settings file read error", ResultKind.Error)]
    PluginSettingsFileReadError = 1885819730u, // Plugin settings file read error
    [ErrorDetails("Plugin settings file write error", ResultKind.Error)]
    PluginSettingsFileWriteError = 1885819735u, // Plugin settings file write error
    [ErrorDetails("Rule load error", ResultKind.Error)]
    RuleLoadError = 1380730226u, // Rule load error
    [ErrorDetails("Rules list is empty", ResultKind.Error)]
    RulesListIsEmpty = 1380731205u, // Rules list is empty
    [ErrorDetails("TaskProc init failed", ResultKind.Error)]
    TaskProcInitFailed = 1414547782u, // TaskProc init failed
    /// <summary>
    /// From here the attached severities change from Error to Suspended, and the last one is
    /// Critical, so these entries are not plain failures.
    /// </summary>
    [ErrorDetails("Rule disabled", ResultKind.Suspended)]
    RuleDisabled = 1380215127u, // Rule disabled
    [ErrorDetails("Rule idle", ResultKind.Suspended)]
    RuleIdle = 1380541548u, // Rule idle
    [ErrorDetails("Rule paused", ResultKind.Suspended)]
    RulePaused = 1381201008u, // Rule paused
    /// <summary>
    /// Critical is the highest severity attached anywhere in this enum.
    /// </summary>
    [ErrorDetails("Failed to load product .DLL", ResultKind.Critical)]
    ProductDllLoadFailed = 1179406404u, // Failed to load product .DLL
  }
}
