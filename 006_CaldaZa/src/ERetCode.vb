''' <summary>
''' Result codes shared by the task engine. The underlying type is Integer, so every value must
''' stay within 0 to 2147483647; the largest here, rc_PluginSettingsFileWriteError, is
''' 1885819735. All values are currently distinct. VB accepts a duplicate without error, but the
''' names sharing that number could then no longer be told apart when converted back to text.
''' </summary>
Public Enum ERetCode
    ''' <summary>
    ''' Zero is also the default of any ERetCode variable or field that is never assigned, so an
    ''' unset result reads as success.
    ''' </summary>
    rc_Ok = 0                                     'Ok
    ''' <summary>
    ''' Generic failure with a small value, separate from rc_UndefinedError and
    ''' rc_InternalError. A test for "not rc_Ok" catches all three; a test for rc_Error catches
    ''' only this one.
    ''' </summary>
    rc_Error = 1                                  'Error
    rc_UndefinedError = 1430614642                'Undefined error
    rc_InternalError = 1229288050                 'Internal error
    rc_UnsupportedFeature = 1433301830            'Unsupported feature
    rc_DisabledFeature = 1147761478               'Disabled feature
    rc_ReadError = 1380282994                     'Reading error
    rc_WriteError = 1464169074                    'Writing error
    rc_OutOfMemory = 1330472301                   'Out of memory
    rc_NotInitialized = 1313435241                'Not initialized
    rc_InvalidDataExchangePtr = 1229210960        'Invalid data exchange pointer
    rc_EmptyRange = 1164801106                    'Empty range
    rc_EmptyList = 1164801100                     'Empty list
    rc_InvalidParameter = 1231976016              'Invalid parameter
    rc_InvalidOperation = 1231976015              'Invalid operation
    rc_BadNumberOfParameters = 1113678926         'Bad number of parameters
    rc_UndefinedAction = 1433297985               'Undefined action
    rc_IncorrectPassword = 1230009207             'Incorrect password
    rc_NeedsPassword = 1313895287                 'Needs password
    rc_RejectNotEncryptFilePsw = 1380861254       'Reject not encrypt file password
    rc_FileIsEncryptedButPageIsnt = 1179206978    'File is encrypted but page isn't
    rc_DifferentPermission = 1147758160           'Different permission
    rc_BadData = 1113678916                       'Bad data
    rc_BadOpen = 1113678927                       'Bad open
    rc_UnsupportedWindowsVersion = 1431197526     'Unsupported version (Windows version)
    rc_UnknownEncoding = 1433290094               'Unknown encoding
    rc_UnsupportedEncoding = 1432634734           'Unsupported encoding
    rc_ItemNotFound = 1229866606                  'Item not found
    rc_EndOfInputStream = 1162824019              'End of input stream
    rc_OutputStreamOverflow = 1330859862          'Output stream overflow
    rc_ObjectBusy = 1331839609                    'Object is busy
    rc_ProcessBusy = 1349665397                   'Process is busy
    ''' <summary>
    ''' rc_Cancel and rc_UserAbort are separate values, so code that handles one does not handle
    ''' the other.
    ''' </summary>
    rc_Cancel = 1131307884                        'Cancelled by user
    rc_UserAbort = 1096970868                     'User abort
    rc_UserRetry = 1383363193                     'User retry
    rc_InputFileMissing = 1229344105              'Input file is missing
    rc_AppendFileMissing = 1095126377             'Append file is missing
    ''' <summary>
    ''' rc_FileNotExists and rc_FileNotFound are separate values with close meanings, so a check
    ''' for one misses the other.
    ''' </summary>
    rc_FileNotExists = 1179534712                 'File doesn't exist
    rc_FileAlreadyExists = 1178682744             'File already exists
    rc_UnsupportedFileType = 1433618004           'Unsupported file type
    rc_FileFormatNotSupported = 1179012691        'File format isn't supported
    rc_MaxFileSizeExceeded = 1296454469           'Max file size exceeded
    rc_MaxFileSizeExceededAndTrunc = 1297303124   'Max file size exceeded (and file was truncated)
    rc_InvalidFileSize = 1229345658               'Invalid file size
    rc_BadFilename = 1111903841                   'Bad filename
    rc_FileIOError = 1179209541                   'File I/O error
    rc_FileHasZeroLength = 1179146828             'File has zero length
    rc_FileNotFound = 1179534916                  'File not found
    rc_FilesNotFound = 1179864646                 'Files not found
    rc_FileAccessDenied = 1178690372              'File access denied
    rc_CantCreateOutputFolder = 1128484678        'Can't create output folder
    rc_InvalidStartFolder = 1230197830            'Invalid start folder
    rc_FileLoadingFailed = 1179403873             'File loading failed
    rc_FileConvertingFailed = 1178814049          'Can't convert file
    rc_FileTypeDisabled = 1179927657              'File type is disabled
    rc_InetError = 1231971653                     'Internet error
    rc_HttpError = 1215590469                     'HTTP error
    rc_FtpError = 1182036037                      'FTP error
    rc_ConnectFailed = 1131300460                 'Unable to connect to server
    rc_GetEMailFailed = 1179469127                'Can't get the email
    rc_SendEMailFailed = 1179469139               'Can't send the email
    rc_ShellExecError = 1397048690                'Open/print via Shell error
    rc_ExeLaunchError = 1165511749                'Program launch error
    ''' <summary>
    ''' rc_PrintError and rc_PrinterError are separate values, so compare against each where
    ''' either may arrive.
    ''' </summary>
    rc_PrintError = 1349676613                    'Print error
    rc_PrinterError = 1349666162                  'Printer error
    rc_InvalidPrinterName = 1229999713            'Invalid printer name
    rc_OpenPrinterError = 1330660722              'Can't open the printer
    rc_NoPrintersFound = 1313895270               'No printers found
    ''' <summary>
    ''' Partial print failure. rc_AllDocumentsPrintError is the separate code for the case where
    ''' nothing was printed.
    ''' </summary>
    rc_SomeDocumentsPrintError = 1399091269       'Some documents were not sent to the printer
    rc_AllDocumentsPrintError = 1097101381        'Unable to print any documents
    rc_SetSelectedPrinterError = 1397968965       'Unable to set selected printer
    rc_COMExcept = 1131375941                     'COM exception
    rc_COMServerLost = 1131375955                 'COM server lost
    rc_COMServerCreationFailed = 1131375939       'COM server creation failed
    rc_COMServerConfigurationFailed = 1131375943  'COM server configuration failed
    rc_CreateDispatchError = 1148416069           'Can't create dispatch
    rc_DDEError = 1147430213                      'DDE error
    rc_QueueIsEmpty = 1363768133                  'Input queue is empty
    ''' <summary>
    ''' Both condition outcomes are nonzero and neither equals rc_Ok, so callers must compare
    ''' against these two members by name.
    ''' </summary>
    rc_ConditionIsFalse = 1128875621              'Condition is false
    rc_ConditionIsTrue = 1128879205               'Condition is true
    ''' <summary>
    ''' Nonzero although the file did load, so a caller that treats anything other than rc_Ok as
    ''' failure will report this case as an error.
    ''' </summary>
    rc_OkLoadedAnotherFilter = 1332429126         'The file was loaded successfully using another filter
    rc_ChangeFilter = 1128688756                  'The file can be loaded by another filter
    rc_ThumbnailMissing = 1414359411              'Thumbnail missing
    rc_ThumbnailNotSupported = 1414360691         'Thumbnails are not supported
    rc_BadImageFile = 1113678921                  'Bad image file
    rc_BadImageThumbnail = 1113678932             'Bad image thumbnail
    rc_ImageDataMissing = 1229213033              'Image data missing
    rc_BorderNotFound = 1114787430                'Border is not found
    rc_SolidBorderColor = 1396863555              'Solid border color
    rc_SizeOrPositionMismatch = 1397706829        'Size/position mismatch
    rc_IncompatibleAppVersion = 1229025366        'Incompatible application version
    rc_UnsupportedAppVersion = 1430351958         'Application version isn't supported
    rc_UnsupportedFormatForApp = 1229342273       'Format isn't supported by application
    rc_ApplicationIsNotInstalled = 1097879113     'Application is not installed
    rc_BadFileList = 1113671276                   'Bad file list
    rc_FileExtensionIsntInList = 1178945865       'File extension isn't in supported list
    rc_FileListIsEmpty = 1179404613               'File list is empty
    rc_BadDocumentFile = 1113670726               'Bad document file
    rc_UnsupportedDocumentType = 1433289812       'Unsupported document type
    rc_BadOrMissingSettingsFile = 1112493395      'Bad or missing settings file
    rc_InvalidConversion = 1229155958             'Invalid conversion
    rc_ObjectIsOff = 1330204518                   'Object is off
    rc_DocumentConversionError = 1147366981       'Document conversion error
    rc_DeleteDocumentError = 1145324914           'Delete document error
    rc_StampFileLoadingFailed = 1397115974        'The file with stamp can't be loaded
    rc_InstallationError = 1232303173             'Installation error
    rc_NoPagesInRange = 1313884498                'No pages in range
    rc_FailedToLoadProductDll = 1179406404        'Failed to load product dll
    rc_UnknownPlugin = 1433292903                 'Unknown plugin
    rc_PluginLaunchError = 1347175794             'Plugin launch error
    rc_PluginTerminatedUnexpectedly = 1347704185  'Plugin terminated unexpectedly
    rc_PluginMayBeDamaged = 1347240516            'Plugin may be damaged
    rc_PluginInternalError = 1348946245           'Plugin internal error
    rc_PluginParametersError = 1348948037         'Plugin parameters error
    rc_PluginTimeout = 1348949097                 'Plugin timeout
    rc_FolderWatcherError = 1181505349            'Folder watcher error
    rc_QueueExtractError = 1363494258             'Queue extract error
    ''' <summary>
    ''' Same split as for printing: rc_AllActionsFailed when every action failed,
    ''' rc_SomeActionsFailed when only some did.
    ''' </summary>
    rc_AllActionsFailed = 1094796908              'All the actions failed
    rc_SomeActionsFailed = 1396786796             'Some actions failed
    rc_RulesChainBreakByCondition = 1380139586    'Rules chain break by condition
    ''' <summary>
    ''' The three rule warnings are nonzero like the errors, so only an explicit check for them
    ''' separates them from failures.
    ''' </summary>
    rc_Warning_RuleDisabled = 1380215127          'Warning: rule is disabled
    rc_Warning_RuleIdle = 1380541548              'Warning: rule is idle
    rc_Warning_RuleStopped = 1381201008           'Warning: rule is stopped
    rc_MoveFromInputFolderError = 1296451910      'Move from input folder error
    rc_PluginSettingsFileReadError = 1885819730   'Plugin settings file reading error
    rc_PluginSettingsFileWriteError = 1885819735  'Plugin settings file writing error
    rc_RuleLoadError = 1380730226                 'Rule loading error
End Enum
