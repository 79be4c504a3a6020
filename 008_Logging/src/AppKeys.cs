/*
 * Holds the program's shared constants: a few numeric limits and codes, a long run of key strings,
 * human-readable title strings, one pattern string, and one method that builds a scripts folder
 * path. Every field is a compile-time const, so its value is copied into each assembly that uses
 * it when that assembly is built, and a changed value reaches those callers only after they are
 * rebuilt. Any comparison sees the string values, not the constant names, and in several places
 * the two differ in spelling or case. GetPyScriptsFolder is the only code that runs, and it uses
 * none of the constants.
 */
using System;
using System.Collections.Generic;
using Logging;
using System.IO;
using System.Reflection;

namespace Logging{public static
class AppKeys{public const int MaxFileCount=300000;
/// <summary>
/// Like MaxFileCount above it, these numeric limits are fixed at compile time, and nothing in this
/// class reads or enforces them.
/// </summary>
public const int RetryCount=5;
public const int MaxRecentItems=100;
/// <summary>
/// 10080 is 7 days × 24 hours × 60 minutes, that is 7 × 1440.
/// </summary>
public const int MinutesPerWeek=10080;
public const int BaseYear=2018;
/// <summary>
/// The four timeout codes are consecutive, 1124 through 1127, and each differs from the others, so
/// one value identifies one case.
/// </summary>
public const int QueryTimeoutCode=1124;
public const int ResultTimeoutCode=1125;
public const int PrintTimeoutCode=1126;
public const int ConvertTimeoutCode=1127;
/// <summary>
/// From here to CollageFilesKey the constants are key strings, and most equal the constant name
/// without its Key suffix, as QueryKey holds Query. The exceptions are noted where they occur.
/// </summary>
public const string QueryKey="Query";
public const string ResultKey="Result";
public const string GeneralKey="General";
public const string ConvertKey="Convert";
public const string PrintKey="Print";
public const string FileInfoKey="FileInfo";
public const string InterfaceKey="Interface";
public const string SettingsKey="Settings";
public const string LoadingSettingsKey="LoadingSettings";
public const string ConvertSettingsKey="ConvertSettings";
public const string PostProcessingKey="PostProcessing";
public const string MacrosInfoKey="MacrosInfo";
/// <summary>
/// LogKey holds the same text as LogSectionTitle further down, and InterfaceKey holds the same text
/// as InterfaceSectionTitle, so a value alone cannot tell a key from a title.
/// </summary>
public const string LogKey="Log";
public const string InstallKey="Install";
/// <summary>
/// PassedFilesActionKey and ProcessedFilesActionKey below hold different strings, so they name two
/// separate entries.
/// </summary>
public const string PassedFilesActionKey="PassedFilesAction";
public const string FailedFilesActionKey="FailedFilesAction";
public const string IncomingEMailKey="IncomingEMail";
public const string DialogKey="Dialog";
public const string JobKey="Job";
public const string VerbKey="Verb";
public const string CanUseTaskLauncherKey="CanUseTaskLauncher";
public const string ErrorDetailsKey="ErrorDetails";
public const string WarningKey="Warning";
public const string OutFolderKey="OutFolder";
public const string StartFolderKey="StartFolder";
public const string UnableToProcessFolderKey="UnableToProcessFolder";
public const string OutFormatKey="OutFormat";
public const string DemoLabelKey="DemoLabel";
public const string RetcodeKey="Retcode";
public const string FilepathKey="Filepath";
public const string FilesKey="Files";
public const string ProcessedFilesActionKey="ProcessedFilesAction";
/// <summary>
/// Holds the same text as FailedFilesActionKey, so both constants name one entry, and changing one
/// without the other would split them.
/// </summary>
public const string FailedFilesActionAltKey="FailedFilesAction";
public const string ArchiveKey="Archive";
public const string OriginalFilepathKey="OriginalFilepath";
public const string AutoRotateKey="AutoRotate";
public const string DisableAdditionalExtsKey="DisableAdditionalExts";
public const string StartPrintSessionKey="StartPrintSession";
public const string AdditionalPaperSizeKey="AdditionalPaperSize";
public const string FilePrintJobNameKey="FilePrintJobName";
public const string PrintEveryNPagesAsNewPrintJobKey="PrintEveryNPagesAsNewPrintJob";
public const string CollateKey="Collate";
public const string ColorModeKey="ColorMode";
public const string CustomTextKey="CustomText";
public const string GrayscaleKey="Grayscale";
public const string CoverPageKey="CoverPage";
public const string CoverPageTemplateKey="CoverPageTemplate";
public const string EndCoverPageTemplateKey="EndCoverPageTemplate";
public const string AttachmentsCoverPagePageTemplateKey="AttachmentsCoverPagePageTemplate";
/// <summary>
/// CopiesKey and CopyKey, like OutFormatKey and OutFormatsKey or WorksheetNameKey and
/// WorksheetNamesKey, differ only by a plural ending, so mixing them up still compiles but names a
/// different entry.
/// </summary>
public const string CopiesKey="Copies";
public const string CopyKey="Copy";
public const string MaxCopiesPerJobKey="MaxCopiesPerJob";
public const string PrintListTimesKey="PrintListTimes";
public const string DuplexModeKey="DuplexMode";
public const string ExistingFileActionsKey="ExistingFileActions";
public const string PrintAsImageKey="PrintAsImage";
public const string PrintCutMarksKey="PrintCutMarks";
public const string ConvertAttachmentsKey="ConvertAttachments";
public const string PrintAttachmentsKey="PrintAttachments";
public const string ExtractAttachmentsKey="ExtractAttachments";
public const string ExtractNestedArchivesKey="ExtractNestedArchives";
public const string SortAttachmentsKey="SortAttachments";
public const string UnknownAttachmentActionKey="UnknownAttachmentAction";
public const string PlaceholderKey="Placeholder";
public const string PlaceholderPathKey="PlaceholderPath";
/// <summary>
/// The value ends in InList, which the constant name leaves out.
/// </summary>
public const string PutMainDocFilenameBeforeItsAttachmentsKey="PutMainDocFilenameBeforeItsAttachmentsInList";
public const string KillHangingProcessesKey="KillHangingProcesses";
/// <summary>
/// This value, like those of AttachmentCoverTrayIdKey, FolderCoverTrayIdKey, ReportTrayIdKey,
/// SourceTrayIdKey, PaperSizeIdKey and ResolutionIdKey, writes ID in capitals. TrayIdForPagesKey
/// and the HelperId keys keep Id as their names write it, and a case-sensitive comparison needs the
/// exact stored spelling.
/// </summary>
public const string CoversTrayIdKey="CoversTrayID";
public const string AttachmentCoverTrayIdKey="AttachmentCoverTrayID";
public const string FolderCoverTrayIdKey="FolderCoverTrayID";
public const string RestoreLastSessionKey="RestoreLastSession";
public const string RecurseSubfoldersKey="RecurseSubfolders";
public const string ReportTrayIdKey="ReportTrayID";
public const string ScaleModeKey="ScaleMode";
public const string ZoomLevelKey="ZoomLevel";
public const string CoverPageModeKey="CoverPageMode";
public const string SourceTrayIdKey="SourceTrayID";
/// <summary>
/// SrcPwdKey, DstPwdKey and the later PasswordKey, KeyFilePasswordKey and ClientSecretValueKey are
/// only entry names, and this class holds no value for any of them.
/// </summary>
public const string SrcPwdKey="SrcPwd";
public const string DstPwdKey="DstPwd";
public const string SubfolderExcludeMasksKey="SubfolderExcludeMasks";
public const string PageRangeKey="PageRange";
public const string SkipRepeatedPagesKey="SkipRepeatedPages";
public const string PageRangeSelectionKey="PageRangeSelection";
public const string NotEmptyPagesKey="NotEmptyPages";
public const string AcceptableBarcodeFormatsKey="AcceptableBarcodeFormats";
public const string PageOrientationKey="PageOrientation";
public const string PaperSizeIdKey="PaperSizeID";
public const string PrinterNameKey="PrinterName";
public const string PrinterRawDevmodeKey="PrinterRawDevmode";
public const string PrintCoverPageKey="PrintCoverPage";
public const string PrintEndCoverPageKey="PrintEndCoverPage";
public const string PrintCoverPageBeforeAttachmentsKey="PrintCoverPageBeforeAttachments";
public const string CoverInTheSamePrintJobKey="CoverInTheSamePrintJob";
public const string AttachmentsInTheSamePrintJobKey="AttachmentsInTheSamePrintJob";
public const string PrintFolderCoverPageKey="PrintFolderCoverPage";
public const string PrintReportPageKey="PrintReportPage";
public const string FolderCoverPageTemplateKey="FolderCoverPageTemplate";
public const string PrintExtraEmptyEvenPageInDuplexKey="PrintExtraEmptyEvenPageInDuplex";
public const string PrintServicePageOnFrontSideKey="PrintServicePageOnFrontSide";
public const string RasterizationResolutionKey="RasterizationResolution";
public const string UseAntialiasingKey="UseAntialiasing";
public const string SinglePrintJobKey="SinglePrintJob";
public const string PrintJobNameKey="PrintJobName";
public const string RememberPrinterNameAndSettingsKey="RememberPrinterNameAndSettings";
public const string RestorePrinterPropertiesOnExitKey="RestorePrinterPropertiesOnExit";
public const string ResolutionIdKey="ResolutionID";
public const string ReverseOrderKey="ReverseOrder";
public const string HorAlignKey="HorAlign";
public const string VerAlignKey="VerAlign";
public const string HorOffsetKey="HorOffset";
public const string VerOffsetKey="VerOffset";
public const string OverprintKey="Overprint";
public const string DisablePrintingEmptyPagesKey="DisablePrintingEmptyPages";
public const string DrawAnnotationsKey="DrawAnnotations";
public const string VectorizeTextKey="VectorizeText";
public const string ExtractIncludeMaskKey="ExtractIncludeMask";
public const string ExtractExcludeMaskKey="ExtractExcludeMask";
public const string IncludeMaskKey="IncludeMask";
public const string ExcludeMaskKey="ExcludeMask";
public const string SkipFilesMaskKey="SkipFilesMask";
public const string TimeoutKey="Timeout";
public const string TempFolderPathKey="TempFolderPath";
public const string EnableCustomScriptsKey="EnableCustomScripts";
public const string EnableCallbackKey="EnableCallback";
public const string MsgCountKey="MsgCount";
public const string UnitsKey="Units";
public const string DpiKey="Dpi";
public const string RasterImageHelperIdKey="RasterImageHelperId";
/// <summary>
/// The value writes MHT2PDF in capitals where the constant name has Mht2Pdf.
/// </summary>
public const string RebexMht2PdfHelperIdKey="RebexMHT2PDFHelperId";
public const string MsgExtractAttachmentsHelperIdKey="MsgExtractAttachmentsHelperId";
public const string FileList2IniHelperIdKey="FileList2IniHelperId";
public const string OcrHelperIdKey="OcrHelperId";
public const string HelperIdKey="HelperId";
public const string LeaksLimitMbKey="LeaksLimitMb";
public const string RestartAfterJobsKey="RestartAfterJobs";
public const string UseCopyOfTheSourceFileKey="UseCopyOfTheSourceFile";
public const string WorksheetNamesKey="WorksheetNames";
public const string WorksheetNameKey="WorksheetName";
public const string SplitWorksheetsKey="SplitWorksheets";
public const string HideMainWndKey="HideMainWnd";
public const string RestoreSubfoldersKey="RestoreSubfolders";
public const string SaveMetadataKey="SaveMetadata";
public const string ExpandBinaryToReadableKey="ExpandBinaryToReadable";
public const string OutFileNameTemplateKey="OutFileNameTemplate";
public const string TemplateKey="Template";
public const string DisabledHelpersKey="DisabledHelpers";
public const string OutFormatsKey="OutFormats";
public const string LanguageKey="Language";
public const string RegionKey="Region";
public const string AllowOnly1CopyOfAppAtATimeKey="AllowOnly1CopyOfAppAtATime";
public const string CheckForUpdatesKey="CheckForUpdates";
public const string CollectUsageMetricsKey="CollectUsageMetrics";
public const string LogVerbosityKey="LogVerbosity";
/// <summary>
/// An underscore splits this value in two, as in the four ColorPage and EmptyPage threshold values
/// and in Internal_Cnv_Eng. The constant names drop those underscores.
/// </summary>
public const string PagesNumberExactButSlowlyKey="PagesNumber_ExactButSlowly";
public const string PrintServicePagesOnlyKey="PrintServicePagesOnly";
public const string TrayIdForPagesKey="TrayIdForPages";
public const string ColorModeForPagesKey="ColorModeForPages";
public const string ThisIsAdditionalPageKey="ThisIsAdditionalPage";
public const string ActionKey="Action";
public const string DeleteEmptySubfoldersKey="DeleteEmptySubfolders";
public const string KeepOriginalSubfoldersKey="KeepOriginalSubfolders";
public const string KeepOutputFilesOnAnyErrorKey="KeepOutputFilesOnAnyError";
public const string KeepOriginalDateTimeKey="KeepOriginalDateTime";
public const string MultipageTypeKey="MultipageType";
public const string IsUniqueContentKey="IsUniqueContent";
public const string OcrLanguagesKey="OcrLanguages";
public const string DownloadsFolderKey="DownloadsFolder";
public const string InsertToKey="InsertTo";
public const string SplitStepKey="SplitStep";
public const string CombineFileKey="CombineFile";
/// <summary>
/// OcrKey holds Ocr while OcrTitle holds OCR, so an ordinal comparison treats them as different and
/// a case-insensitive one treats them as equal.
/// </summary>
public const string OcrKey="Ocr";
public const string ForPrintingKey="ForPrinting";
public const string ColorPagePixelThresholdKey="ColorPage_PixelThreshold";
public const string ColorPageChannelThresholdKey="ColorPage_ChannelThreshold";
public const string EmptyPagePixelThresholdKey="EmptyPage_PixelThreshold";
public const string EmptyPageChannelThresholdKey="EmptyPage_ChannelThreshold";
public const string InternalCnvEngKey="Internal_Cnv_Eng";
public const string ExtractedFilesKey="ExtractedFiles";
public const string GetDetailedInfoKey="GetDetailedInfo";
public const string PagesCountKey="PagesCount";
public const string ColorPagesCountKey="ColorPagesCount";
public const string GrayPagesCountKey="GrayPagesCount";
public const string AttachmentsCountKey="AttachmentsCount";
public const string GetAttachmentsFileListKey="GetAttachmentsFileList";
public const string PathKey="Path";
public const string SizeKey="Size";
public const string LastModifiedTimeKey="LastModifiedTime";
public const string MailDeliveryTimeKey="MailDeliveryTime";
public const string MessagesCountKey="MessagesCount";
public const string AngleKey="Angle";
public const string RotationClockwiseKey="RotationClockwise";
public const string BackgroundColorKey="BackgroundColor";
public const string InterpolateKey="Interpolate";
public const string AddressKey="Address";
public const string ServerKey="Server";
public const string ServerTypeKey="ServerType";
public const string UserNameKey="UserName";
public const string PasswordKey="Password";
public const string HostNameKey="HostName";
public const string UrlKey="Url";
public const string PortKey="Port";
public const string SslModeKey="SslMode";
public const string AuthenticationKey="Authentication";
public const string FromAddressKey="FromAddress";
public const string PersonKey="Person";
public const string ToAddressKey="ToAddress";
public const string ReplyToAddressKey="ReplyToAddress";
public const string SubjectKey="Subject";
public const string BodyKey="Body";
public const string KeyFileKey="KeyFile";
public const string KeyFilePasswordKey="KeyFilePassword";
public const string ClientIdKey="ClientId";
public const string ClientSecretValueKey="ClientSecretValue";
public const string TenantIdKey="TenantId";
public const string UseInternalEnginesWheneverPossibleKey="UseInternalEnginesWheneverPossible";
public const string DbgDumpScriptKey="DbgDumpScript";
public const string CloseAfterJobKey="CloseAfterJob";
public const string ProductVersionKey="ProductVersion";
/// <summary>
/// From here to CollageFilesKey the values again equal their names without Key, and several repeat
/// strings already defined above under other constants.
/// </summary>
public const string ConvertFileKey="ConvertFile";
public const string PrintFileKey="PrintFile";
public const string PrintFileListKey="PrintFileList";
public const string GetDocumentPreviewKey="GetDocumentPreview";
/// <summary>
/// Same text as PagesCountKey. NotEmptyPagesAltKey and NotEmptyPagesKey form another such pair, as
/// do AttachmentsCountAltKey and AttachmentsCountKey, so each pair resolves to a single entry.
/// </summary>
public const string PagesCountAltKey="PagesCount";
/// <summary>
/// The value writes BW in capitals where the name has Bw.
/// </summary>
public const string ColorBwPagesCountKey="ColorBWPagesCount";
public const string NotEmptyPagesAltKey="NotEmptyPages";
public const string PagesWithBarcodesKey="PagesWithBarcodes";
public const string PageSizesKey="PageSizes";
public const string AttachmentsCountAltKey="AttachmentsCount";
public const string ExtractContentKey="ExtractContent";
public const string GetEMailMessagesKey="GetEMailMessages";
public const string CheckMailBoxSettingsKey="CheckMailBoxSettings";
public const string CheckSmtpSettingsKey="CheckSmtpSettings";
public const string DoEMailMessagesActionKey="DoEMailMessagesAction";
public const string GetFtpItemsListKey="GetFtpItemsList";
public const string GetFtpFilesKey="GetFtpFiles";
public const string UploadFilesToFtpKey="UploadFilesToFtp";
public const string CheckHttpConnectionKey="CheckHttpConnection";
public const string UploadFilesToHttpKey="UploadFilesToHttp";
public const string SendEMailKey="SendEMail";
public const string GetPrintFormatsKey="GetPrintFormats";
public const string GetResolvedPrintSettingsForFileKey="GetResolvedPrintSettingsForFile";
public const string PyScriptKey="PyScript";
public const string RestartKey="Restart";
public const string ConvertExcelToIniFileKey="ConvertExcelToIniFile";
public const string CollageFilesKey="CollageFiles";
/// <summary>
/// Title strings start here. Most contain spaces and sentence case, while several short ones, such
/// as OCR, PDF, PCL and TEXT, are all capitals, unlike the PascalCase key strings.
/// </summary>
public const string DocumentPrintingSettingsTitle="Document printing settings";
public const string DocumentConvertingSettingsTitle="Document converting settings";
public const string ListOfDocumentsSettingsTitle="List of Documents settings";
public const string ListOfFilesSettingsTitle="List of Files settings";
public const string PageLayoutTitle="Page layout";
public const string SinglePrintJobModeTitle="Single print job mode";
public const string AttachmentsTitle="Attachments";
public const string PaperSourcesTitle="Paper sources";
public const string ServicePagesTitle="Service pages";
public const string MultiplePagesPerSheetTitle="Multiple pages per sheet";
public const string FilesAndFoldersTitle="Files and folders";
public const string PostProcessingTitle="Post processing";
public const string StatisticsTitle="Statistics";
public const string InterfaceSectionTitle="Interface";
public const string TaskProcessorTitle="Task processor";
public const string LogSectionTitle="Log";
public const string MiscellaneousTitle="Miscellaneous";
public const string OcrTitle="OCR";
public const string PrinterTitle="Printer";
public const string OnProgramStartTitle="On program start";
public const string OnProgramExitTitle="On program exit";
public const string OutputFormatsTitle="Output formats";
public const string FileLoadingSettingsTitle="File loading settings";
public const string PdfTitle="PDF";
public const string HtmlTitle="HTML";
public const string EmailMessageFormatTitle="Email message format";
public const string PclTitle="PCL";
public const string ZplTitle="ZPL";
public const string ExcelTitle="Excel";
public const string CadTitle="CAD";
public const string WordTitle="Word";
public const string TextTitle="TEXT";
/// <summary>
/// The pattern is held as a plain string, and nothing in this class compiles or applies it.
/// </summary>
public const string RegexPlaceholderPattern="(_|_)<*>";
/// <summary>
/// Joins the folder of the assembly holding this class with a py-scripts subfolder, using a
/// backslash: an assembly in folder X gives X\py-scripts. The folder is neither created nor
/// checked, and the path is recomputed on each call.
/// </summary>
public static
string GetPyScriptsFolder() {
// GetExecutingAssembly returns the assembly that contains this code, not the program's entry
// assembly, so the result follows wherever this library's file is placed.
return
Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)+"\\py-scripts";}
}
}
