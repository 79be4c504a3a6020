// DocuFreezer's names for classes that stand elsewhere under other names: the Logging library's
// (008, the same names FCUtils gives them in 002_Utils/src/Utils/Logging.Names.cs), FCUtils'
// result codes, and the dialogs and interfaces that Status calls by their v4 names.
global using IniFile = Logging.IniFile;
global using XmlLogger = Logging.XmlLogWriter;
global using IXLogger = Logging.ReportWriter;
global using FileLogger = Logging.FileLogger;
global using FSExtensions = Logging.FileHelpers;
global using OSVersionInfo = Logging.WindowsVersion;
global using StringExtensions = Logging.StringExtensions;
global using static Logging.StringExtensions;
global using static Logging.CollectionExtensions;
global using static Logging.FileHelpers;
global using static Logging.KeyValueStoreExtensions;
global using Logger = Logging.ReportWriter;
global using static Logging.NumericHelpers;
// FCUtils returns Utils.RC; the program writes the same codes as ERetcode.
global using ERetcode = Utils.RC;
// The wizard-page interface (ShowAsWizardPage) of the activation pages.
global using Printer = DocuFreezer.Writers.EventIssuer;
// The dialogs Status calls by their v4 names, each the one window that holds the job.
global using SetterValueDic = DocuFreezer.Dictionaries.FileNotFoundDialog;
global using ParamVisitor = DocuFreezer.Visitors.FilePasswordProtectedDialog;
global using MethodService = DocuFreezer.Structs.EditIniFileDialog;
global using MethodContainerList = DocuFreezer.Lists.AboutDialog;
global using Observer = DocuFreezer.Shared.ActivationWizard_StartPage;
global using AttributeService = DocuFreezer.Pages.EditIniSetting;
