// DocuFreezer's names for classes that stand elsewhere under other names: the Logging library's
// (008, the same names FCUtils gives them in 002_Utils/src/Utils/Logging.Names.cs), FCUtils'
// result codes, and the interface of the activation wizard's pages.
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
global using Observer = DocuFreezer.Shared.ActivationWizard_StartPage;
