/*
 * Maps each OperationKind to a catalog entry describing an external application, and on first
 * lookup probes the machine to fill in that entry's executable path, version, label and install
 * status. Find builds the kind-to-entry dictionary lazily from the static KnownApps table, then
 * passes the chosen entry to FillInfo, which runs LoadInfo at most once per entry. LoadInfo finds
 * a path through COM ProgID lookup, the registry App Paths key, uninstall keys or fixed locations
 * depending on the kind, reads the file version, then sets compatibility, label and support status
 * from it. The entries live in a static array, so state filled through one catalog instance is
 * seen by every other instance. GetFontFolders reuses Find to locate font directories beside
 * certain installed applications.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text;
using Microsoft.Win32;

namespace Logging
{
	public class AppCatalog
	{
		/// <summary>
		/// Built on the first Find call; it holds references to the same static KnownApps entries,
		/// so filling an entry through this dictionary changes the shared entry.
		/// </summary>
		private Dictionary<OperationKind, AppCatalog.AppEntry> entriesByKind;

		/// <summary>
		/// Handed to FillInfo on every lookup, but it only matters for the first lookup of an entry
		/// and only when its level is high enough for tracing.
		/// </summary>
		public XmlLogWriter Host;

		/// <summary>
		/// Each row gives kind, display name, executable name (may be empty), COM ProgID (may be
		/// empty), semicolon-separated extensions and optional fallback ProgIDs. Kinds must be
		/// unique, because Find adds them with Dictionary.Add, which throws on a duplicate key.
		/// </summary>
		private static AppCatalog.AppEntry[] KnownApps = new AppCatalog.AppEntry[]
		{
			new AppCatalog.AppEntry(OperationKind.Word, "Microsoft Word", "winword.exe", "Word.Application", "doc;docx;rtf;wpc", null),
			new AppCatalog.AppEntry(OperationKind.Excel, "Microsoft Excel", "excel.exe", "Excel.Application", "xls;xlsx;csv", null),
			new AppCatalog.AppEntry(OperationKind.PowerPoint, "Microsoft Power Point", "powerpnt.exe", "PowerPoint.Application", "ppt;pptx", null),
			new AppCatalog.AppEntry(OperationKind.Outlook, "Microsoft Outlook", "outlook.exe", "Outlook.Application", "msg", null),
			new AppCatalog.AppEntry(OperationKind.Publisher, "Microsoft Publisher", "mspub.exe", "Publisher.Application", "pub", null),
			new AppCatalog.AppEntry(OperationKind.Visio, "Microsoft Visio", "visio.exe", "Visio.Application", "vsd;vsdx", null),
			new AppCatalog.AppEntry(OperationKind.OneNote, "OneNote", "", "OneNote.Application", "one", null),
			new AppCatalog.AppEntry(OperationKind.MsProject, "MsProject", "", "MSProject.Application", "mpp", null),
			new AppCatalog.AppEntry(OperationKind.WordPad, "WordPad", "wordpad.exe", "", "txt;rtf", null),
			new AppCatalog.AppEntry(OperationKind.Notepad, "Notepad", "notepad.exe", "", "txt", null),
			new AppCatalog.AppEntry(OperationKind.AcrobatReader, "Adobe Acrobat Reader", "", "", "pdf", null),
			new AppCatalog.AppEntry(OperationKind.Acrobat, "Adobe Acrobat", "", "AcroExch.App", "pdf", null),
			new AppCatalog.AppEntry(OperationKind.AutoCad, "Autodesk AutoCAD", "", "AutoCAD.Application", "dwg;dxf", null),
			new AppCatalog.AppEntry(OperationKind.TrueView, "Autodesk TrueView", "", "AutoCAD.Application.22", "dwg;dxf", new string[] { "AutoCAD.Application.24" }),
			new AppCatalog.AppEntry(OperationKind.Inventor, "Autodesk Inventor", "", "Inventor.Application", "idw;ipt;iam;ipn", null),
			new AppCatalog.AppEntry(OperationKind.InventorView, "Autodesk Inventor View", "", "Rubicon.AppCtrl", "idw", null),
			new AppCatalog.AppEntry(OperationKind.DesignReview, "Autodesk Design Review", "", "DesignReview.ViewsCtrl", "dwf;dwfx", null),
			new AppCatalog.AppEntry(OperationKind.CorelDraw, "CorelDRAW", "corel", "CorelDRAW.Application", "cdr", new string[] { "CorelDRAWSE.Application" }),
			new AppCatalog.AppEntry(OperationKind.OpenOffice, "Open Office", "soffice.exe", "com.sun.star.ServiceManager", "odt;ods;odp;odg;odf", null),
			new AppCatalog.AppEntry(OperationKind.GhostScript, "GhostScript", "psdirect.dll", "", "ps;eps", null),
			new AppCatalog.AppEntry(OperationKind.NuancePdf, "NuancePDF", "", "NuancePDF.App", "pdf", null),
			new AppCatalog.AppEntry(OperationKind.EDrawings, "eDrawings", "", "EModelView.EModelViewControl", "dwg;dxf", null),
			new AppCatalog.AppEntry(OperationKind.SolidWorks, "SolidWorks", "SLDWORKS.exe", "SldWorks.Application", "eprt;eprtx;easm;easmx;edrw;edrwx;sldprt;sldasm;slddrw;prtdot;asmdot;drwdot;3dxml;stl;cals;prt;xpr;asm;xas", null),
			new AppCatalog.AppEntry(OperationKind.SolidEdge, "SolidEdge", "", "SolidEdge.Application", "dft", null),
			new AppCatalog.AppEntry(OperationKind.Chrome, "Chrome", "chrome.exe", "", "htm;html", null),
			new AppCatalog.AppEntry(OperationKind.GhostPcl, "GhostPCL", "gpcl6win32.exe", "", "pcl;plt", null),
			new AppCatalog.AppEntry(OperationKind.MathCadPrime, "MathCAD Prime", "", "MathcadPrime.Application", "mcdx;mctx", null),
			new AppCatalog.AppEntry(OperationKind.InDesign, "Adobe InDesign", "InDesign.exe", "", "indp;idap;indd;indt;indl;inx;idml;qxd;qxt;indb;joboptions", null),
			new AppCatalog.AppEntry(OperationKind.Kompas, "KOMPAS-3D", "KOMPAS.Exe", "Kompas.Application.7", "cdw;kdw;spw", null)
		};

		/// <summary>
		/// Returns the entry for a kind, or null if the table has no such kind. Every hit goes
		/// through FillInfo, but the probing runs only on the first call for that entry; later
		/// calls return the already filled entry.
		/// </summary>
		public AppCatalog.AppEntry Find(OperationKind kind)
		{
			if (this.entriesByKind == null)
			{
				// The dictionary is filled in a local and stored only when complete, so an
				// exception during the build leaves the field null and the next call builds again.
				Dictionary<OperationKind, AppCatalog.AppEntry> dictionary = new Dictionary<OperationKind, AppCatalog.AppEntry>();
				foreach (AppCatalog.AppEntry known in AppCatalog.KnownApps)
				{
					dictionary.Add(known.Kind, known);
				}
				this.entriesByKind = dictionary;
			}
			if (!this.entriesByKind.ContainsKey(kind))
			{
				return null;
			}
			AppCatalog.AppEntry entry = this.entriesByKind[kind];
			entry.FillInfo(this.Host);
			return entry;
		}

		/// <summary>
		/// True for the kinds from Word through Publisher (values 100 to 105).
		/// </summary>
		public static bool IsOfficeAppKind(OperationKind kind)
		{
			return kind >= OperationKind.Word && kind <= OperationKind.Publisher;
		}

		/// <summary>
		/// Collects font folders beside installed apps: a Fonts directory next to the AutoCad and
		/// TrueView executables, and for EDrawings the first subfolder whose name contains "fonts"
		/// under a top-level EDrawings* folder in each common program files root. Returns null,
		/// never an empty list, when nothing is found; any exception also returns null and drops
		/// folders already collected.
		/// </summary>
		public List<string> GetFontFolders()
		{
			try
			{
				List<string> fontFolders = new List<string>();
				AppCatalog.AppEntry autoCad = this.Find(OperationKind.AutoCad);
				if (autoCad != null && autoCad.Status == InstallStatus.Installed)
				{
					// Example: an AppPath of C:\A\acad.exe leads to checking C:\A\Fonts.
					string fontsFolder = Path.GetDirectoryName(autoCad.AppPath) + "\\Fonts";
					if (DirectoryHelper.DirectoryExists(fontsFolder))
					{
						fontFolders.Add(fontsFolder);
					}
				}
				AppCatalog.AppEntry trueView = this.Find(OperationKind.TrueView);
				if (trueView != null && trueView.Status == InstallStatus.Installed)
				{
					string fontsFolder = Path.GetDirectoryName(trueView.AppPath) + "\\Fonts";
					if (DirectoryHelper.DirectoryExists(fontsFolder))
					{
						fontFolders.Add(fontsFolder);
					}
				}
				AppCatalog.AppEntry eDrawings = this.Find(OperationKind.EDrawings);
				if (eDrawings != null && eDrawings.Status == InstallStatus.Installed)
				{
					string[] roots = new string[] { Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFiles), Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFilesX86) };
					for (int i = 0; i < roots.Length; i++)
					{
						DirectoryInfo root = new DirectoryInfo(roots[i]);
						// The flag is reset for each root, so at most one fonts folder is added
						// per root.
						bool found = false;
						foreach (DirectoryInfo eDrawingsFolder in root.EnumerateDirectories("EDrawings*", SearchOption.TopDirectoryOnly))
						{
							foreach (DirectoryInfo subfolder in eDrawingsFolder.EnumerateDirectories())
							{
								// The match is case-insensitive and by substring, so a folder
								// named "TrueTypeFonts" also counts.
								if (subfolder.Name.ToLowerInvariant().Contains("fonts"))
								{
									fontFolders.Add(subfolder.FullName);
									found = true;
									break;
								}
							}
							if (found)
							{
								break;
							}
						}
					}
				}
				return CollectionExtensions.IsNullOrEmpty<string>(fontFolders) ? null : fontFolders;
			}
			catch
			{
				return null;
			}
		}

		public AppCatalog()
		{
		}

		/// <summary>
		/// Holds the fixed description of one application plus the probed results; the public
		/// result fields mean something only after FillInfo has run, and Status keeps its default
		/// value when no path is found.
		/// </summary>
		public class AppEntry
		{
			public OperationKind Kind;

			public string DisplayName;

			/// <summary>
			/// Text shown with version details; it starts equal to DisplayName and LoadInfo appends
			/// to it or replaces it.
			/// </summary>
			public string Label;

			public string AppPath;

			/// <summary>
			/// Semicolon-separated extensions without dots, e.g. "xls;xlsx;csv".
			/// </summary>
			public string FileExtensions;

			/// <summary>
			/// Starts as 0.0 and stays so when LoadInfo stops before reading a version.
			/// </summary>
			public Version AppVersion = new Version();

			public InstallStatus Status;

			/// <summary>
			/// Changed only for the EDrawings kind, where it picks the x64 or x32 label.
			/// </summary>
			public bool useX64Name = true;

			/// <summary>
			/// Set only for office kinds that reach the versioned path: 0 goes with an unsupported
			/// entry, 2 with a supported one.
			/// </summary>
			public int Compatibility;

			/// <summary>
			/// Set only when FillInfo gets a writer at Debug2 or above; while null, every trace
			/// call is skipped through the null-conditional operator.
			/// </summary>
			internal XmlLogWriter Logger;

			/// <summary>
			/// For the AutoCad kind LoadInfo overwrites this with the lower-cased file name of the
			/// resolved path.
			/// </summary>
			private string exeName;

			private string progId;

			private string[] alternateProgIds;

			/// <summary>
			/// Set at the very start of LoadInfo, so an exception thrown while probing still
			/// prevents a second attempt on later lookups.
			/// </summary>
			private bool infoFilled;

			internal AppEntry(OperationKind kind, string displayName, string exeName, string progId, string fileExtensions, string[] alternateProgIds = null)
			{
				this.Kind = kind;
				this.DisplayName = displayName;
				this.exeName = exeName;
				this.progId = progId;
				this.FileExtensions = fileExtensions;
				this.alternateProgIds = alternateProgIds;
				this.Label = displayName;
				// Starts empty rather than null so string calls such as IndexOf in LoadInfo work
				// before any path is found.
				this.AppPath = "";
			}

			/// <summary>
			/// Scans the uninstall subkeys of the given registry view for a name containing "GPL
			/// Ghostscript", reads DisplayVersion into version and builds the console executable
			/// path from the folder of UninstallString. Returns true only when that file exists; a
			/// failure inside a matching subkey is swallowed and the scan goes on.
			/// </summary>
			private bool TryFindGhostscript(ref string path, ref decimal version, RegistryView view)
			{
				try
				{
					RegistryKey key = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, view);
					key = key.OpenSubKey("SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\Uninstall");
					if (key != null)
					{
						foreach (string subKeyName in key.GetSubKeyNames())
						{
							if (subKeyName.Contains("GPL Ghostscript"))
							{
								try
								{
									key = key.OpenSubKey(subKeyName);
									if (key != null)
									{
										string displayVersion = key.GetValue("DisplayVersion") as string;
										if (displayVersion != null)
										{
											// TryParse writes zero on failure, so an unparsable
											// DisplayVersion resets version to 0; "9.54" gives
											// 9.54.
											decimal.TryParse(displayVersion, NumberStyles.Any, CultureInfo.InvariantCulture, out version);
										}
										path = key.GetValue("UninstallString") as string;
										path = path.Trim(new char[] { '"' });
										int separatorIndex = path.LastIndexOf("\\");
										if (separatorIndex != -1)
										{
											path = path.Substring(0, separatorIndex) + (view == RegistryView.Registry64 ? "\\bin\\gswin64c.exe" : "\\bin\\gswin32c.exe");
											return FileHelpers.FileExists(path);
										}
										return false;
									}
								}
								catch
								{
								}
							}
						}
					}
				}
				catch
				{
				}
				return false;
			}

			/// <summary>
			/// Reads the default value of the HKLM App Paths subkey named after fileName in the
			/// default registry view. Returns that string, or an empty string when the value is
			/// absent, not a string, or the read throws; callers test the result with
			/// IsNullOrEmpty.
			/// </summary>
			private string GetPathFromAppPaths(string fileName)
			{
				try
				{
					this.Logger?.Trace("\"" + fileName + "\": Try to get path from by HKLM...AppPaths");
					string path = WindowsHelper.GetRegistryValue(RegistryHive.LocalMachine, "SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\App Paths\\" + fileName, "", null, RegistryView.Default) as string;
					if (path != null)
					{
						this.Logger?.Trace("Path found: \"" + path + "\"");
						return path;
					}
				}
				catch
				{
				}
				this.Logger?.Trace("Path not found");
				return "";
			}

			private bool IsComServerAvailable()
			{
				if (StringExtensions.IsNullOrEmpty(this.progId))
				{
					return false;
				}
				Type type = null;
				try
				{
					type = Type.GetTypeFromProgID(this.progId, false);
					if (type == null)
					{
						return false;
					}
					Marshal.GetActiveObject(this.progId);
					return true;
				}
				catch (COMException)
				{
					try
					{
						Activator.CreateInstance(type);
						return true;
					}
					catch
					{
					}
				}
				return false;
			}

			/// <summary>
			/// Trace logging through the writer happens only when its level is Debug2 or higher.
			/// Otherwise LoadInfo runs with no logger.
			/// </summary>
			internal void FillInfo(XmlLogWriter log)
			{
				// The probe runs once per entry; later calls return at once, even with a different
				// writer.
				if (!this.infoFilled)
				{
					if (log != null && log.Level >= ReportWriter.Verbosity.Debug2)
					{
						this.Logger = log;
						// Pushing an entry groups LoadInfo's trace lines under one "Fill appinfo"
						// record until PopEntry.
						XmlLogWriter.LogEntry entry = log.PushEntry(log.CreateTrace(string.Format("Fill appinfo for {0}", this.Kind)));
						this.LoadInfo();
						log.PopEntry(entry, null);
					}
					else
					{
						log = null;
						this.LoadInfo();
					}
				}
			}

			/// <summary>
			/// Probes the machine in three stages: find AppPath by a kind-specific route, read the
			/// executable's file version into state and AppVersion, then set Status and Label from
			/// that version. No path ends with Status at its default; a path that is not an
			/// existing file, or a failed version read, goes to SetUnknownVersion; some kinds mark
			/// themselves unsupported or not installed before any version is read.
			/// </summary>
			private void LoadInfo()
			{
				AppCatalog.AppEntry.VersionState state;
				state.Owner = this;
				this.infoFilled = true;
				// 1.0 is the fallback used when the file reports neither a major nor a minor part.
				state.VersionNumber = 1.0m;
				FileVersionInfo versionInfo;
				WindowsHelper.ComServerLocator locator;
				// Entries with a ProgID take the COM route; the else-if chain further down handles
				// only kinds without one.
				if (!StringExtensions.IsNullOrEmpty(this.progId))
				{
					this.Logger?.Trace("Try get info by progId: \"" + this.progId + "\"");
					locator = new WindowsHelper.ComServerLocator(this.progId, this.Logger);
					// Alternates are tried in order only when the primary ProgID gives no path;
					// the first that resolves wins.
					if (locator.ResolveExecutablePath())
					{
						this.AppPath = locator.ExecutablePath;
					}
					else if (!CollectionExtensions.IsNullOrEmpty<string>(this.alternateProgIds))
					{
						foreach (string alternateProgId in this.alternateProgIds)
						{
							locator = new WindowsHelper.ComServerLocator(alternateProgId, null);
							if (locator.ResolveExecutablePath())
							{
								this.AppPath = locator.ExecutablePath;
								break;
							}
						}
					}
					if (this.Kind == OperationKind.OpenOffice)
					{
						// Cuts anything after the executable name, e.g. "...\program\soffice.exe
						// -nologo" becomes "...\program\soffice.exe"; 11 is the length of
						// "soffice.exe". The match is case-sensitive.
						int exeIndex = this.AppPath.IndexOf("soffice.exe");
						if (exeIndex != -1)
						{
							this.AppPath = this.AppPath.Substring(0, exeIndex + 11);
						}
					}
					this.Logger?.Trace(StringExtensions.IsNullOrEmpty(this.AppPath) ? "App path not found" : "App path found: \"" + this.AppPath + "\"");
					// The fallbacks run when the COM route gave no path or a path that is not an
					// existing file; an empty result from GetPathFromAppPaths ends LoadInfo as not
					// installed.
					if (StringExtensions.IsNullOrEmpty(this.AppPath) || !FileHelpers.FileExists(this.AppPath))
					{
						if (AppCatalog.IsOfficeAppKind(this.Kind))
						{
							switch (this.Kind)
							{
								case OperationKind.Word:
									this.AppPath = this.GetPathFromAppPaths("Winword.exe");
									break;
								case OperationKind.Excel:
									this.AppPath = this.GetPathFromAppPaths("Excel.exe");
									break;
								case OperationKind.PowerPoint:
									this.AppPath = this.GetPathFromAppPaths("Powerpnt.exe");
									break;
								case OperationKind.Outlook:
									this.AppPath = this.GetPathFromAppPaths("Outlook.exe");
									break;
								case OperationKind.Publisher:
									this.AppPath = this.GetPathFromAppPaths("MSPub.exe");
									break;
								case OperationKind.Visio:
									this.AppPath = this.GetPathFromAppPaths("Visio.exe");
									if (StringExtensions.IsNullOrEmpty(this.AppPath))
									{
										this.AppPath = this.GetPathFromAppPaths("Visio32.exe");
									}
									break;
							}
						}
						else if (this.Kind == OperationKind.OpenOffice)
						{
							this.AppPath = this.GetPathFromAppPaths("soffice.exe");
						}
						else if (this.Kind == OperationKind.MathCadPrime)
						{
							this.Logger?.Trace("MathCadPrime: trying out the rest");
							try
							{
								string installPath = WindowsHelper.GetRegistryValue(RegistryHive.LocalMachine, "SOFTWARE\\PTC\\Mathcad Prime\\Mathcad Prime 1.0", "InstallPath", null, RegistryView.Default) as string;
								if (installPath != null)
								{
									// The joined path is not checked here; if the file is missing,
									// the check after the kind-specific block treats the entry as
									// installed with an unknown version.
									this.AppPath = PathHelper.CombineTwo(installPath, "MathCADPrime.exe");
									this.Logger?.Trace("Well, may be it is: \"" + this.AppPath + "\"?");
								}
								else
								{
									this.Logger?.Trace("Conclusion: not installed");
								}
							}
							catch
							{
							}
						}
					}
					if (this.Kind == OperationKind.AutoCad)
					{
						// The executable file name decides the display name; the two LT names mark
						// the entry unsupported and stop before any version is read. An empty
						// AppPath gives an empty name, so the name gets nothing after the space
						// and the empty-path check below ends the probe.
						this.exeName = Path.GetFileName(this.AppPath).ToLowerInvariant();
						if (this.exeName == "acad.exe" || this.exeName == "aclauncher.exe")
						{
							this.DisplayName = "AutoCAD";
						}
						else if (this.exeName == "aclt.exe" || this.exeName == "acadlt.exe")
						{
							this.DisplayName = "AutoCAD LT";
							this.Status = InstallStatus.Unsupported;
							return;
						}
						else
						{
							this.DisplayName = "AutoCAD " + this.exeName;
						}
					}
					else if (this.Kind == OperationKind.Acrobat)
					{
						// A SCAPackageLevel of 1 in the 64-bit view makes the entry count as not
						// installed with a null AppPath; any other value, or none, keeps the
						// normal flow.
						object packageLevel = WindowsHelper.GetRegistryValue(RegistryHive.LocalMachine, "SOFTWARE\\Adobe\\Adobe Acrobat\\DC\\Installer\\", "SCAPackageLevel", null, RegistryView.Registry64);
						if (packageLevel is int && (int)packageLevel == 1)
						{
							this.AppPath = null;
							this.Status = InstallStatus.NotInstalled;
							return;
						}
					}
					else if (this.Kind == OperationKind.EDrawings)
					{
						string name32 = "eDrawings x32";
						string name64 = "eDrawings x64";
						this.useX64Name = true;
						Guid clsid = default(Guid);
						// locator is the one made for the primary ProgID, since this kind has no
						// alternates. A CLSID equal to the fixed GUID selects the x32 label; any
						// other CLSID, or none, keeps the x64 label.
						if (locator.TryGetClsid(ref clsid))
						{
							Guid clsid32 = new Guid(954889784, 14800, 17656, 170, 61, 230, 69, 5, 178, 230, 224);
							this.useX64Name = clsid.CompareTo(clsid32) != 0;
						}
						this.Label = this.useX64Name ? name64 : name32;
					}
				}
				else if (this.Kind == OperationKind.AcrobatReader)
				{
					// The registered command is reduced to the executable: a leading quote is
					// dropped, then everything from the next quote on is cut. Example:
					// "\"C:\R\AcroRd32.exe\" \"%1\"" becomes C:\R\AcroRd32.exe; an unquoted
					// command keeps its arguments.
					this.AppPath = Registry.GetValue(Registry.ClassesRoot + "\\Applications\\AcroRD32.exe\\shell\\Read\\command", "", "") as string;
					if (StringExtensions.IsNullOrEmpty(this.AppPath))
					{
						this.Logger?.Trace("AcroRD32.exe not found");
						return;
					}
					if (this.AppPath[0] == '"')
					{
						this.AppPath = this.AppPath.Remove(0, 1);
					}
					int quoteIndex = this.AppPath.IndexOf('"');
					if (quoteIndex != -1)
					{
						this.AppPath = this.AppPath.Substring(0, quoteIndex);
					}
				}
				else if (this.Kind == OperationKind.GhostScript)
				{
					// The 64-bit view is tried first and the 32-bit view only if that fails. The
					// registry version kept in state is overwritten by the file version when the
					// file has one.
					if (!this.TryFindGhostscript(ref this.AppPath, ref state.VersionNumber, RegistryView.Registry64) && !this.TryFindGhostscript(ref this.AppPath, ref state.VersionNumber, RegistryView.Registry32))
					{
						this.Status = InstallStatus.NotInstalled;
						this.Logger?.Trace("GhostScript not found");
						return;
					}
				}
				else if (this.Kind == OperationKind.GhostPcl)
				{
					// Looked up only beside the running assembly; a missing file sets AppPath to
					// null, which ends LoadInfo as not installed.
					this.AppPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location) + "\\thirdparty\\pcl\\gpcl6win32.exe";
					if (!FileHelpers.FileExists(this.AppPath))
					{
						this.Logger?.Trace("GhostPCL is not installed as our thirdparty part");
						this.AppPath = null;
					}
				}
				else if (this.Kind == OperationKind.WordPad)
				{
					// The path is built without a check; a missing file is later treated as
					// installed with an unknown version.
					this.AppPath = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) + "\\Windows NT\\Accessories\\wordpad.exe";
				}
				else if (this.Kind == OperationKind.Notepad)
				{
					this.AppPath = Registry.GetValue(Registry.ClassesRoot + "\\Applications\\notepad.exe\\shell\\open\\command", "", "") as string;
					if (StringExtensions.IsNullOrEmpty(this.AppPath))
					{
						this.Logger?.Trace("Notepad not found");
						return;
					}
					// The registered command holds environment variables and arguments: it is
					// expanded into a 1024-character buffer, then each '%' and everything after it
					// is cut from the end and whitespace trimmed. Example:
					// "%SystemRoot%\system32\NOTEPAD.EXE %1" expands to
					// "C:\Windows\system32\NOTEPAD.EXE %1" and ends as
					// C:\Windows\system32\NOTEPAD.EXE.
					StringBuilder buffer = new StringBuilder(1024);
					NativeMethods.ExpandEnvironmentStrings(this.AppPath, buffer, buffer.Capacity);
					this.AppPath = buffer.ToString();
					while (true)
					{
						int percentIndex = this.AppPath.LastIndexOf('%');
						if (percentIndex == -1)
						{
							break;
						}
						this.AppPath = this.AppPath.Substring(0, percentIndex);
					}
					this.AppPath = this.AppPath.Trim();
				}
				else if (!StringExtensions.IsNullOrEmpty(this.exeName))
				{
					// Remaining kinds without a ProgID fall back to App Paths by executable name;
					// kinds with neither keep an empty path.
					this.AppPath = this.GetPathFromAppPaths(this.exeName);
				}
				if (StringExtensions.IsNullOrEmpty(this.AppPath))
				{
					this.Logger?.Trace("Path not found. App not installed");
					return;
				}
				// A path that is not an existing file still counts as installed; SetUnknownVersion
				// decides version and status.
				if (!FileHelpers.FileExists(this.AppPath))
				{
					this.SetUnknownVersion(this.Kind, ref state);
					this.Logger?.Trace("App .exe not found by given path, but we assume that the app is installed with unknown version");
					return;
				}
				try
				{
					versionInfo = FileVersionInfo.GetVersionInfo(this.AppPath);
					if (versionInfo.FileMajorPart != 0 || versionInfo.FileMinorPart != 0)
					{
						// The minor part becomes the digits after the point, so its digit count
						// sets the divisor. Example: 19.1 gives 19 + 1/10 = 19.1; 11.12 gives 11 +
						// 12/100 = 11.12.
						decimal divisor = (decimal)Math.Pow(10d, string.Format("{0}", versionInfo.FileMinorPart).Length);
						int major = versionInfo.FileMajorPart;
						// A file major of 29 is recorded as 21 in both the decimal and AppVersion,
						// so all later checks see 21.
						if (major == 29)
						{
							major = 21;
						}
						state.VersionNumber = major + versionInfo.FileMinorPart / divisor;
						this.AppVersion = new Version(major, versionInfo.FileMinorPart);
					}
					else
					{
						// With no usable file version, AppVersion comes from the version in state,
						// the 1.0 default or a registry value; 9.54 gives Version(9, 5), keeping
						// only the first decimal digit.
						this.AppVersion = new Version((int)state.VersionNumber, (int)((state.VersionNumber - (int)state.VersionNumber) * 10));
					}
				}
				catch
				{
					this.SetUnknownVersion(this.Kind, ref state);
					return;
				}
				// Reached only with an existing file and a read version; the checks below can
				// still lower this to Unsupported.
				this.Status = InstallStatus.Installed;
				this.Logger?.Trace(string.Format("App installed; version: {0}", state.VersionNumber));
				if (AppCatalog.IsOfficeAppKind(this.Kind))
				{
					// Version 12 is decided by ProductVersion characters 5 and 6: "12.0.6425.1000"
					// gives 64, so 2; "12.0.4518.1014" gives 45, so 0. Non-digits there give 2; a
					// ProductVersion of 12 characters or fewer leaves Compatibility unchanged.
					if ((int)state.VersionNumber == 12)
					{
						if (versionInfo.ProductVersion.Length > 12)
						{
							int build;
							if (int.TryParse(versionInfo.ProductVersion.Substring(5, 2), out build) && build < 64)
							{
								this.Compatibility = 0;
							}
							else
							{
								this.Compatibility = 2;
							}
						}
					}
					else if (state.VersionNumber < 12.0m)
					{
						this.Compatibility = 0;
					}
					else
					{
						this.Compatibility = 2;
					}
					// The entry is marked unsupported but still gets its year suffix below.
					if (state.VersionNumber < 12.0m || this.Compatibility == 0)
					{
						this.Status = InstallStatus.Unsupported;
					}
					// Majors with no case, such as 13 or anything above 16, get no suffix.
					switch ((int)state.VersionNumber)
					{
						case 8:
							this.Label += " 97";
							break;
						case 9:
							this.Label += " 2000";
							break;
						case 10:
							this.Label += " 2002";
							break;
						case 11:
							this.Label += " 2003";
							break;
						case 12:
							this.Label += " 2007";
							break;
						case 14:
							this.Label += " 2010";
							break;
						case 15:
							this.Label += " 2013";
							break;
						case 16:
							this.Label += " 2016";
							break;
					}
					// Office kinds stop here and skip the per-kind labels below.
					return;
				}
				// OneNote and MsProject (kind values 106 and 107).
				if (this.Kind == OperationKind.OneNote || this.Kind == OperationKind.MsProject)
				{
					// One decimal with the invariant culture, e.g. 15.23 shows as "15.2".
					this.Label = this.DisplayName + " " + state.VersionNumber.ToString("N1", CultureInfo.InvariantCulture);
					return;
				}
				// Kinds not listed, such as Chrome or WordPad, keep the label set earlier.
				switch (this.Kind)
				{
					case OperationKind.CorelDraw:
					case OperationKind.DesignReview:
					case OperationKind.OpenOffice:
					case OperationKind.GhostScript:
					case OperationKind.SolidWorks:
						this.Label = this.DisplayName + " " + state.VersionNumber.ToString("N1", CultureInfo.InvariantCulture);
						break;
					case OperationKind.AcrobatReader:
					case OperationKind.Acrobat:
						if (state.VersionNumber < 5.0m)
						{
							this.Status = InstallStatus.Unsupported;
						}
						this.Label = this.DisplayName + " " + state.VersionNumber.ToString("N1", CultureInfo.InvariantCulture);
						break;
					case OperationKind.AutoCad:
					case OperationKind.TrueView:
					{
						// Versions below 15 are marked unsupported but still labelled.
						if (state.VersionNumber < 15.0m)
						{
							this.Status = InstallStatus.Unsupported;
						}
						// Lookup from major and first minor digit to a year name; the search stops
						// at the first match, and two rows share "2014".
						AppCatalog.AppEntry.YearVersion[] years = new AppCatalog.AppEntry.YearVersion[]
						{
							new AppCatalog.AppEntry.YearVersion(15, 0, "2000"),
							new AppCatalog.AppEntry.YearVersion(15, 1, "2000i"),
							new AppCatalog.AppEntry.YearVersion(15, 6, "2002"),
							new AppCatalog.AppEntry.YearVersion(16, 0, "2004"),
							new AppCatalog.AppEntry.YearVersion(16, 1, "2005"),
							new AppCatalog.AppEntry.YearVersion(16, 2, "2006"),
							new AppCatalog.AppEntry.YearVersion(17, 0, "2007"),
							new AppCatalog.AppEntry.YearVersion(17, 1, "2008"),
							new AppCatalog.AppEntry.YearVersion(17, 2, "2009"),
							new AppCatalog.AppEntry.YearVersion(18, 0, "2010"),
							new AppCatalog.AppEntry.YearVersion(18, 1, "2011"),
							new AppCatalog.AppEntry.YearVersion(18, 2, "2012"),
							new AppCatalog.AppEntry.YearVersion(19, 0, "2013"),
							new AppCatalog.AppEntry.YearVersion(19, 1, "2014"),
							new AppCatalog.AppEntry.YearVersion(25, 1, "2014"),
							new AppCatalog.AppEntry.YearVersion(20, 0, "2015"),
							new AppCatalog.AppEntry.YearVersion(20, 1, "2016"),
							new AppCatalog.AppEntry.YearVersion(28, 0, "2018")
						};
						int major = (int)state.VersionNumber;
						// Only the first decimal digit is compared, so 18.12 gives minor 1 and
						// matches the 2011 row.
						int minor = (int)((state.VersionNumber - (int)state.VersionNumber) * 10);
						string yearSuffix = "";
						for (int i = 0; i < years.Length; i++)
						{
							if (major == years[i].Major && minor == years[i].Minor)
							{
								yearSuffix = " " + years[i].YearName;
								break;
							}
						}
						if (string.IsNullOrEmpty(yearSuffix))
						{
							// An unmatched version replaces the label, e.g. version 22.0 gives
							// "<DisplayName> 22.0.0 Unknown version".
							this.Label = string.Format("{0} {1}.{2} Unknown version", this.DisplayName, this.AppVersion, minor);
							return;
						}
						this.Label += yearSuffix;
						break;
					}
					case OperationKind.EDrawings:
					{
						int year;
						// Majors 27, 28, 30 and 31 map to fixed years; any other major is added to
						// 2000, so a file major of 29, already turned into 21, gives 2021.
						switch ((int)state.VersionNumber)
						{
							case 27:
								year = 2019;
								break;
							case 28:
								year = 2020;
								break;
							case 30:
								year = 2022;
								break;
							case 31:
								year = 2023;
								break;
							default:
								year = 2000 + (int)state.VersionNumber;
								break;
						}
						this.Label = string.Format("{0} {1}", this.DisplayName, year);
						break;
					}
					case OperationKind.NuancePdf:
						// Below 1.2 is unsupported; the label is left unchanged for this kind.
						if (state.VersionNumber < 1.2m)
						{
							this.Status = InstallStatus.Unsupported;
						}
						break;
				}
			}

			/// <summary>
			/// For office kinds the version comes from the registry CurVer of the entry's ProgID:
			/// when found, the entry becomes installed with that whole-number version and a "
			/// version N" suffix; when not, nothing is set. Every other kind is marked installed
			/// with version 1.0 and an " unknown version" suffix.
			/// </summary>
			private void SetUnknownVersion(OperationKind kind, ref AppCatalog.AppEntry.VersionState state)
			{
				if (AppCatalog.IsOfficeAppKind(kind))
				{
					foreach (AppCatalog.AppEntry entry in AppCatalog.KnownApps)
					{
						if (entry.Kind == kind)
						{
							int version = AppCatalog.AppEntry.GetLatestComVersion(entry.progId);
							if (version != -1)
							{
								state.VersionNumber = version;
								this.AppVersion = new Version(version, 0);
								this.Label += string.Format(" version {0}", version);
								this.Status = InstallStatus.Installed;
							}
							return;
						}
					}
				}
				state.VersionNumber = 1m;
				this.AppVersion = new Version(1, 0);
				this.Label += " unknown version";
				this.Status = InstallStatus.Installed;
			}

			/// <summary>
			/// Reads the default value of the ProgID's CurVer key and returns the integer after
			/// "&lt;progId&gt;."; for "App.Application" a CurVer of "App.Application.16" gives 16.
			/// Returns -1 when the value is missing, has another prefix, has a tail such as "16.1",
			/// or the read throws.
			/// </summary>
			internal static int GetLatestComVersion(string progId)
			{
				try
				{
					string currentVersion = WindowsHelper.GetRegistryString(RegistryHive.ClassesRoot, progId + "\\CurVer", "", null, RegistryView.Default);
					int version;
					if (currentVersion != null && currentVersion.StartsWith(progId + ".") && int.TryParse(currentVersion.Substring(progId.Length + 1), out version))
					{
						return version;
					}
				}
				catch
				{
				}
				return -1;
			}

			/// <summary>
			/// One row of the year table; Major holds the major version and Minor its first decimal
			/// digit.
			/// </summary>
			private class YearVersion
			{
				public byte Major;

				public byte Minor;

				public string YearName;

				public YearVersion(byte major, byte minor, string yearName)
				{
					this.Major = major;
					this.Minor = minor;
					this.YearName = yearName;
				}
			}

			/// <summary>
			/// Passed by ref so SetUnknownVersion's change to VersionNumber is seen by LoadInfo.
			/// </summary>
			[StructLayout(LayoutKind.Auto)]
			private struct VersionState
			{
				public decimal VersionNumber;

				public AppCatalog.AppEntry Owner;
			}
		}
	}
}
