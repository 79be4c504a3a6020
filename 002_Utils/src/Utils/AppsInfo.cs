/*
 * Detects which of a fixed set of desktop applications are installed on a Windows machine and
 * reports each one's executable path, version, display name and usability status. A static table
 * holds one AppItemInfo per AppId. GetAppInfo builds a lookup over that table on first use and
 * calls Fill on the requested entry. Fill finds the executable through a COM ProgID, a registry
 * value or a fixed folder, reads its file version and applies per-application rules that set the
 * status and add an edition name. The table is static and Fill runs only once per entry, so every
 * AppsInfo instance shares the same results and they are never refreshed. CollectCADFontFolders
 * builds on GetAppInfo to gather font folders from the CAD viewers it finds.
 */
using System;
using System.IO;
using System.Collections.Generic;

using System.Text;
using Const;
using System.Diagnostics;
using static Utils.Win32;
using System.Globalization;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Reflection;
using System.Runtime.InteropServices;
using Utils;
using Microsoft.Win32;

namespace Utils
{
    #region class AppsInfo
    public class AppsInfo
    {
        #region class AppItemInfo

        /// <summary>
        /// Detection result for one application, filled lazily by Fill; the public fields are read
        /// by callers once GetAppInfo returns.
        /// </summary>
        public class AppItemInfo
        {
            /// <summary>
            /// One row of the AutoCAD lookup: a major version and the first decimal digit of the
            /// minor version, mapped to a release name.
            /// </summary>
            class ACadVrs
            {
                public byte major;
                public byte minor;
                public string name;

                public ACadVrs(byte major, byte minor, string name)
                {
                    this.major = major;
                    this.minor = minor;
                    this.name = name;
                }
            }

            /// <summary>
            /// Major.minor taken from the executable's file version, or from the fallback decimal
            /// when the file reports 0.0.
            /// </summary>
            public Version version = new Version();
            public AppId type;
            public string name;
            /// <summary>
            /// Starts equal to name; Fill may append a release year or version number, or replace
            /// it entirely.
            /// </summary>
            public string fullname;
            public string exePath;
            /// <summary>
            /// Semicolon-separated list of file extensions the application handles.
            /// </summary>
            public string exts;
            /// <summary>
            /// Set to CanUsed only after a version has been read; may then be lowered to
            /// WrongVersion. Early returns in Fill leave it as it was.
            /// </summary>
            public AppStatus status;
            /// <summary>
            /// Only assigned for Microsoft Office types, where 0 together with version 12 marks an
            /// unsupported build.
            /// </summary>
            public int servicePack;
            string exeName;
            /// <summary>
            /// When not empty, Fill locates the executable through OLEAutomationHelper with this
            /// ProgID instead of the registry or fixed paths.
            /// </summary>
            string progId;
            /// <summary>
            /// Guards Fill so its detection runs at most once per entry, even if the first run
            /// threw part way through.
            /// </summary>
            bool filled;

            internal AppItemInfo(AppId type, string name, string exeName, string progId, string exts)
            {
                this.type = type;
                this.name = name;
                this.exeName = exeName;
                this.progId = progId;
                this.exts = exts;
                fullname = name;
                exePath = "";
            }

            /// <summary>
            /// Scans HKLM Uninstall entries in the given registry view and takes the first subkey
            /// whose name contains "GPL Ghostscript". The directory is the UninstallString with
            /// quotes stripped and cut at its last backslash; bin\gswin64c.exe (64-bit view) or
            /// bin\gswin32c.exe is appended. Returns whether that file exists. Any exception yields
            /// false.
            /// </summary>
            bool FindGhostScript(ref string path, ref decimal dvers, RegistryView rview)
            {
                try
                {
                    RegistryKey key = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, rview);

                    key = key.OpenSubKey(@"SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall");
                    if (key != null)
                    {
                        string[] keys = key.GetSubKeyNames();
                        foreach (string subKey in keys)
                        {
                            if (subKey.IndexOf("GPL Ghostscript", StringComparison.OrdinalIgnoreCase) >= 0)
                            {
                                try
                                {
                                    key = key.OpenSubKey(subKey);
                                    if (key != null)
                                    {
                                        String str;

                                        if ((str = key.GetValue("DisplayVersion") as String) != null)
                                        {
                                            // Invariant culture keeps a dotted version string such
                                            // as "9.52" parsing the same on every locale; if
                                            // parsing fails, TryParse sets dvers to 0.
                                            Decimal.TryParse(str, System.Globalization.NumberStyles.Any,
                                                System.Globalization.CultureInfo.InvariantCulture, out dvers);
                                        }
                                        path = key.GetValue("UninstallString") as String;
                                        path = path.Trim(new char[] { '"' });
                                        int indx = path.LastIndexOf("\\");
                                        if (indx != -1)
                                        {
                                            path = path.Substring(0, indx) + (rview == RegistryView.Registry64 ? @"\bin\gswin64c.exe" : @"\bin\gswin32c.exe");
                                            return File.Exists(path);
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
            /// Fills path, version, name and status for this entry. Each AppId takes its own branch
            /// to find the executable, and the version checks below run only if the file exists.
            /// </summary>
            internal void Fill()
            {

                if (filled)
                    return;
                // Set before any work, so an exception from helpers or the registry does not cause
                // a retry on later calls.
                filled = true;
                // Fallback version used when the file reports 0.0; only GhostScript replaces it
                // before the file is read.
                Decimal version = 1.0M;
                if (!String.IsNullOrEmpty(progId))
                {
                    OLEAutomationHelper helper = new OLEAutomationHelper(progId, null);
                    if (helper.GetApplicationPath())
                    {
                        exePath = helper.applicationPath;
                    }

                    if (type == AppId.OpenOffice)
                    {
                        int indx = exePath.IndexOf("soffice.exe");
                        if (indx != -1)
                        {
                            // Keeps the path up to and including "soffice.exe" (11 characters) and
                            // drops anything that follows it.
                            exePath = exePath.Substring(0, indx + 11);
                        }
                    }
                    else if (type == AppId.AutoCad)
                    {
                        // The executable file name decides the AutoCAD flavour. With an empty path
                        // this becomes "" and the name falls to the generic "AutoCAD " branch.
                        exeName = Path.GetFileName(exePath).ToLowerInvariant();
                        if (exeName == "acad.exe" || exeName == "aclauncher.exe")
                        {
                            name = "AutoCAD";
                        }
                        else if (exeName == "aclt.exe" || exeName == "acadlt.exe")
                        {
                            name = "AutoCAD LT";
                            status = AppStatus.WrongVersion;
                            // The LT flavour is marked WrongVersion and returns before any file
                            // version is read.
                            return;
                        }
                        else
                        {
                            name = "AutoCAD " + exeName;
                        }
                    }
                    else if (type == AppId.EDrawings)
                    {
                        bool isX32 = true;
                        string x32 = "eDrawings x32";
                        string x64 = "eDrawings x64";
                        Guid clsid = Guid.Empty;
                        if (helper.GetClsid(ref clsid))
                        {
                            // Fixed CLSID compared with the one registered for the ProgID to
                            // choose between the two eDrawings labels.
                            Guid x64Clid = new Guid(0x38EA7638, 0x39D0, 0x44F8, 0xAA, 0x3D, 0xE6, 0x45, 0x05, 0xB2, 0xE6, 0xE0);
                            isX32 = (clsid.CompareTo(x64Clid) != 0);
                        }
                        fullname = isX32 ? x64 : x32;
                    }
                }
                else if (type == AppId.AcrobatReader)
                {
                    // Default value of the Acrobat Reader "Read" shell command. Registry.GetValue
                    // returns null when the key is missing and "" when the value is missing; both
                    // end detection here.
                    exePath = Registry.GetValue(Registry.ClassesRoot.ToString() + @"\Applications\AcroRD32.exe\shell\Read\command", "", "") as string;
                    if (exePath.IsNullOrEmpty())
                    {
                        return;
                    }
                    if (exePath[0] == '\"')
                    {
                        exePath = exePath.Remove(0, 1);
                    }

                    // Drops the leading quote and then everything from the next quote on, so only
                    // the executable path is left. For example, "\"C:\\x\\AcroRd32.exe\" \"%1\""
                    // becomes C:\x\AcroRd32.exe.
                    int i = exePath.IndexOf('"');
                    if (i != -1)
                        exePath = exePath.Substring(0, i);

                }

                else if (type == AppId.GhostScript)
                {
                    // Tries the 64-bit registry view first and the 32-bit view only if that fails.
                    // A successful call also sets the fallback version from DisplayVersion.
                    if (!FindGhostScript(ref exePath, ref version, RegistryView.Registry64))
                    {
                        if (!FindGhostScript(ref exePath, ref version, RegistryView.Registry32))
                        {
                            status = AppStatus.NotInstalled;
                            return;
                        }
                    }
                }
                else if (type == AppId.GhostPCL)
                {
                    // GhostPCL is expected in thirdparty\pcl beside the running assembly rather
                    // than being looked up.
                    exePath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location) + @"\thirdparty\pcl\gpcl6win32.exe";
                }
                else if (type == AppId.WordPad)
                {
                    exePath = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) + @"\Windows NT\Accessories\wordpad.exe";
                }
                else if (type == AppId.Notepad)
                {
                    exePath = Registry.GetValue(Registry.ClassesRoot.ToString() + @"\Applications\notepad.exe\shell\open\command", "", "") as string;
                    if (exePath.IsNullOrEmpty())
                    {
                        return;
                    }

                    StringBuilder sb = new StringBuilder(1024);
                    // Expands variables such as %SystemRoot% in the registry command into a buffer
                    // of 1024 characters.
                    NativeMethods.ExpandEnvironmentStrings(exePath, sb, sb.Capacity);
                    exePath = sb.ToString();

                    // Each pass cuts the text at the last remaining '%', so the loop ends by
                    // cutting at the first '%'. This removes argument placeholders such as "%1":
                    // "C:\\W\\notepad.exe %1" becomes "C:\\W\\notepad.exe " and is then trimmed.
                    while (true)
                    {
                        int i1 = exePath.LastIndexOf('%');
                        if (i1 == -1)
                            break;
                        exePath = exePath.Substring(0, i1);
                    }
                    exePath = exePath.Trim();
                }
                else if (type == AppId.Chrome)
                {
                    exePath = Registry.GetValue(Registry.LocalMachine.ToString() + @"\Software\Microsoft\Windows\CurrentVersion\App Paths\chrome.exe", "", "") as string;
                    if (exePath.IsNullOrEmpty())
                    {
                        return;
                    }
                }

                // Without an existing executable, nothing below runs and status keeps its prior
                // value.
                if (exePath.IsNullOrEmpty() || !File.Exists(exePath))
                    return;
                
                FileVersionInfo fileInfo;
                try
                {
                    fileInfo = FileVersionInfo.GetVersionInfo(exePath);
                    if (fileInfo.FileMajorPart != 0 || fileInfo.FileMinorPart != 0)
                    {
                        // Turns major.minor into a decimal by dividing minor by 10 to the power of
                        // its digit count. Minor 5 gives mult 10 and 12.5. Minor 16 gives mult 100
                        // and 12.16. Minor 0 gives mult 10 and 12.0.
                        var mult = (decimal)Math.Pow(10, string.Format("{0}", fileInfo.FileMinorPart).Length);
                        version = (decimal)fileInfo.FileMajorPart + (decimal)fileInfo.FileMinorPart / mult;
                        this.version = new Version(fileInfo.FileMajorPart, fileInfo.FileMinorPart);
                    }
                    else
                    {
                        // Builds the Version from the fallback decimal's integer part and first
                        // fractional digit; a DisplayVersion of 9.52 gives Version(9, 5).
                        this.version = new Version((int)version, (int)((version - (int)version)*10));
                    }
                }
                catch
                {
                    return;
                }
                
                status = AppStatus.CanUsed;
                
                if (IsMsOffice(type))
                {
                    // For version 12, the service pack comes from two characters at offset 5 of
                    // ProductVersion. In "12.0.4518.1014" these are "45", which is below 64, so
                    // servicePack is 0. Strings of 12 characters or fewer leave servicePack
                    // unchanged.
                    if ((int)version == 12)
                    {
                        if (fileInfo.ProductVersion.Length > 12)
                        {
                            int a;
                            if (int.TryParse(fileInfo.ProductVersion.Substring(5, 2), out a) && a < 64)
                                servicePack = 0;
                            else
                                servicePack = 2;
                        }
                    }
                    else if (version < 12.0M)
                    {
                        servicePack = 0;
                    }
                    else
                    {
                        servicePack = 2;
                    }

                    // Office counts as usable only from version 12 with servicePack 2, which every
                    // version above 12 gets.
                    if (version < 12.0M || servicePack == 0)
                    {
                        status = AppStatus.WrongVersion;
                    }
                    
                    // Maps the integer major version to a release year. Versions without a case,
                    // such as 13 or 17, keep fullname unchanged.
                    switch ((int)version)
                    {
                        case 8: fullname += " 97"; break;
                        case 9: fullname += " 2000"; break;
                        case 10: fullname += " 2002"; break;
                        case 11: fullname += " 2003"; break;
                        case 12: fullname += " 2007"; break;
                        case 14: fullname += " 2010"; break;
                        case 15: fullname += " 2013"; break;
                        case 16: fullname += " 2016"; break;
                    }
                }
                else if (type == AppId.AutoCad || type == AppId.Autodesk_TrueView)
                {
                    if (version < 15.0M)
                    {
                        status = AppStatus.WrongVersion;
                    }
                    // Rows are matched on the exact major version and on the first decimal digit
                    // of the minor version. The table order only matters when two rows share both
                    // numbers.
                    ACadVrs[] autocadVrss = new ACadVrs[]{
                        new ACadVrs(15, 0, "2000"),
                        new ACadVrs(15, 1, "2000i"),
                        new ACadVrs(15, 6, "2002"),
                        new ACadVrs(16, 0, "2004"),
                        new ACadVrs(16, 1, "2005"),
                        new ACadVrs(16, 2, "2006"),
                        new ACadVrs(17, 0, "2007"),
                        new ACadVrs(17, 1, "2008"),
                        new ACadVrs(17, 2, "2009"),
                        new ACadVrs(18, 0, "2010"),
                        new ACadVrs(18, 1, "2011"),
                        new ACadVrs(18, 2, "2012"),
                        new ACadVrs(19, 0, "2013"),
                        new ACadVrs(19, 1, "2014"),
                        new ACadVrs(25, 1, "2014"),
                        new ACadVrs(20, 0, "2015"),
                        new ACadVrs(20, 1, "2016"),
                        new ACadVrs(28, 0, "2018"),
                        };
                    int rMjrVrs = (int)version;
                    // First fractional digit only. For file version 20.16 the decimal is 20.16, so
                    // this gives 1 and matches the (20, 1) row.
                    int rMnrVrs = (int)((version - (int)version) * 10);
                    string vrsName = "";
                    for (int i = 0; i < autocadVrss.Length; ++i)
                    {
                        if (rMjrVrs == autocadVrss[i].major && rMnrVrs == autocadVrss[i].minor)
                        {
                            vrsName = " ";
                            vrsName += autocadVrss[i].name;
                            break;
                        }
                    }

                    if (String.IsNullOrEmpty(vrsName))
                    {
                        // With no table match, fullname is replaced rather than appended, e.g.
                        // "AutoCAD 21.0.0 Unknown version", and the method returns.
                        fullname = string.Format("{0} {1}.{2} Unknown version", name, this.version, rMnrVrs);
                        return;
                    }
                    else
                    {
                        fullname += vrsName;
                    }
                }
                else if (type == AppId.EDrawings)
                {
                    // eDrawings years are 2000 plus the major version, except major 27, which maps
                    // to 2019; for example major 25 gives 2025.
                    int ver = (int)version == 27 ? 2019 : 2000 + (int)version;
                    fullname = string.Format("{0} {1}", name, ver);
                }
                else if (type == AppId.NuancePDF)
                {
                    if (version < 1.2M)
                    {
                        status = AppStatus.WrongVersion;
                    }
                }
                else if (type == AppId.AcrobatReader || type == AppId.Acrobat)
                {
                    if (version < 5.0M)
                    {
                        status = AppStatus.WrongVersion;
                    }
                    // "N1" in invariant culture always prints one decimal with a dot, e.g. 11.0
                    // becomes "Adobe Acrobat Reader 11.0".
                    fullname = name + " " + version.ToString("N1", CultureInfo.InvariantCulture);
                }
                else if (type == AppId.OneNote
                    || type == AppId.MsProject
                    || type == AppId.CorelDRAW
                    || type == AppId.DesignReview
                    || type == AppId.GhostScript
                    || type == AppId.OpenOffice
                    || type == AppId.SolidWorks)
                {
                    fullname = name + " " + version.ToString("N1", CultureInfo.InvariantCulture);
                }
            }
        }
        #endregion

        /// <summary>
        /// Lookup by AppId over the static entries, created on the first GetAppInfo call.
        /// </summary>
        Dictionary<AppId, AppItemInfo> appList;

        /// <summary>
        /// Shared entries for all instances: name, executable name, COM ProgID (empty when found
        /// another way) and handled extensions. Each AppId may appear only once, because
        /// Dictionary.Add would throw on a duplicate.
        /// </summary>
        static AppItemInfo[] appItemsInfoList = new AppItemInfo [] {
            new AppItemInfo(AppId.Word, "Microsoft Word", "winword.exe", "Word.Application", "doc;docx;rtf;wpc"),
            new AppItemInfo(AppId.Excel, "Microsoft Excel", "excel.exe", "Excel.Application", "xls;xlsx;csv"),
            new AppItemInfo(AppId.PowerPoint, "Microsoft Power Point", "powerpnt.exe", "PowerPoint.Application", "ppt;pptx"),
            new AppItemInfo(AppId.Outlook, "Microsoft Outlook", "outlook.exe", "Outlook.Application", "msg"),
            new AppItemInfo(AppId.Publisher, "Microsoft Publisher", "mspub.exe", "Publisher.Application", "pub"),
            new AppItemInfo(AppId.Visio, "Microsoft Visio", "visio.exe", "Visio.Application", "vsd;vsdx"),
            new AppItemInfo(AppId.OneNote, "OneNote", "", "OneNote.Application", "one"),
            new AppItemInfo(AppId.MsProject, "MsProject", "", "MSProject.Application", "mpp"),
            new AppItemInfo(AppId.WordPad, "WordPad", "wordpad.exe", "", "txt;rtf"),
            new AppItemInfo(AppId.Notepad, "Notepad", "notepad.exe", "", "txt"),
            new AppItemInfo(AppId.AcrobatReader, "Adobe Acrobat Reader", "", "", "pdf"),
            new AppItemInfo(AppId.Acrobat, "Adobe Acrobat", "", "AcroExch.App", "pdf"),
            new AppItemInfo(AppId.AutoCad, "Autodesk AutoCAD", "", "AutoCAD.Application", "dwg;dxf"),
            new AppItemInfo(AppId.Autodesk_TrueView, "Autodesk TrueView", "", "AutoCAD.Application.22", "dwg;dxf"),
            new AppItemInfo(AppId.AutodeskInventor, "Autodesk Inventor", "", "Inventor.Application", "idw;ipt;iam;ipn"),
            new AppItemInfo(AppId.AutodeskInventorView, "Autodesk Inventor View", "", "Rubicon.AppCtrl","idw"),
            new AppItemInfo(AppId.DesignReview, "Autodesk Design Review", "", "DesignReview.ViewsCtrl","dwf;dwfx"),
            new AppItemInfo(AppId.CorelDRAW, "CorelDRAW", "corel", "CorelDRAW.Application","cdr"),
            new AppItemInfo(AppId.OpenOffice, "Open Office", "soffice.exe", "com.sun.star.ServiceManager","odt;ods;odp;odg;odf"),
            new AppItemInfo(AppId.GhostScript, "GhostScript", "psdirect.dll", "","ps;eps"),
            new AppItemInfo(AppId.NuancePDF, "NuancePDF", "", "NuancePDF.App","pdf"),
            new AppItemInfo(AppId.EDrawings, "eDrawings", "", "EModelView.EModelViewControl","dwg;dxf"),
            new AppItemInfo(AppId.SolidWorks, "SolidWorks", "SLDWORKS.exe", "SldWorks.Application", "eprt;eprtx;easm;easmx;edrw;edrwx;sldprt;sldasm;slddrw;prtdot;asmdot;drwdot;3dxml;stl;cals;prt;xpr;asm;xas"),
            new AppItemInfo(AppId.SolidEdge, "SolidEdge", "", "SolidEdge.Application", "dft"),
            new AppItemInfo(AppId.Chrome, "Chrome", "", "", ""),
            new AppItemInfo(AppId.GhostPCL, "GhostPCL", "gpcl6win32.exe", "", "pcl"),
            new AppItemInfo(AppId.MathCADPrime, "MathCAD Prime", "", "MathcadPrime.Application", "mcdx;mctx")
        };
        #region public Methods

        /// <summary>
        /// Возвращает информацию об указанном приложени.
        /// </summary>
        /// <param name="app">Идентификатор указанного приложения.</param>
        public AppItemInfo GetAppInfo(AppId app)
        {
            if (appList == null)
            {
                appList = new Dictionary<AppId, AppItemInfo>();
                foreach (AppItemInfo info in appItemsInfoList)
                {
                    appList.Add(info.type, info);
                }
            }
            // An AppId missing from the table returns null without calling Fill.
            if (!appList.ContainsKey(app))
                return null;

            AppItemInfo ret = appList[app];
            try
            {
                ret.Fill();
            }
            catch (DllNotFoundException) // no Windows COM (ole32) here: the app stays not installed
            {
            }
            return ret;
        }


        /// <summary>
        /// True for exactly the six Office types that get the service-pack and release-year rules
        /// in Fill.
        /// </summary>
        public static bool IsMsOffice(AppId AppId)
        {
            switch (AppId)
            {
                case AppId.Word:
                case AppId.Excel:
                case AppId.PowerPoint:
                case AppId.Outlook:
                case AppId.Publisher:
                case AppId.Visio:
                    return true;
                default:
                    return false;
            }
        }

        /// <summary>
        /// Collects font directories from AutoCAD, TrueView and eDrawings when each is detected as
        /// usable. Returns null when none exist or when any exception occurs.
        /// </summary>
        public List<string> CollectCADFontFolders()
        {
            try
            {
                List<string> FontFolders = new List<string>();

                AppItemInfo ai = GetAppInfo(AppId.AutoCad);
                if (ai.status == AppStatus.CanUsed)
                {
                    // The Fonts folder is taken as a direct child of the executable's directory
                    // and added only if it exists.
                    string s = Path.GetDirectoryName(ai.exePath) + "\\Fonts";
                    if (Directory.Exists(s))
                    {
                        FontFolders.Add(s);
                    }
                }
                ai = GetAppInfo(AppId.Autodesk_TrueView);
                if (ai.status == AppStatus.CanUsed)
                {
                    string s = Path.GetDirectoryName(ai.exePath) + "\\Fonts";
                    if (Directory.Exists(s))
                    {
                        FontFolders.Add(s);
                    }
                }
                ai = GetAppInfo(AppId.EDrawings);
                if (ai.status == AppStatus.CanUsed)
                {
                    // eDrawings fonts are searched under both the common program files folders,
                    // not next to its executable.
                    string[] o_folder = new string[] { 
                        Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFiles), 
                        Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFilesX86)
                    };
                    foreach (string s_cms in o_folder)
                    {
                        DirectoryInfo folder_cms = new DirectoryInfo(s_cms);
                        // Reset for each root, so at most one font folder is added per root: the
                        // first subfolder whose name contains "fonts" in the first matching
                        // EDrawings* directory that has one.
                        bool found = false;
                        foreach (DirectoryInfo o_fld_cms in folder_cms.EnumerateDirectories("EDrawings*", SearchOption.TopDirectoryOnly))
                        {
                            DirectoryInfo folder;
                            folder = new DirectoryInfo(o_fld_cms.FullName);
                            foreach (DirectoryInfo o_fld in folder.EnumerateDirectories())
                            {
                                if (o_fld.Name.ToLowerInvariant().Contains("fonts"))
                                {
                                    FontFolders.Add(o_fld.FullName);
                                    found = true;
                                    break;
                                }
                            }
                            if (found)
                                break;
                        }
                    }
                }
                // An empty result is reported as null rather than as an empty list.
                return FontFolders.IsNullOrEmpty() ? null : FontFolders;
            }
            catch
            {
            }
            return null;
        }

        #endregion
    }
    #endregion
}
