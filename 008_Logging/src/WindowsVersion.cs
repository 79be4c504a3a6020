/*
 * Detects the running Windows release once, in the static constructor, and exposes it through
 * static read-only properties. Version numbers first come from Environment.OSVersion. The platform
 * then decides whether the 9x or the NT rules map them to a WindowsRelease, and the NT path can
 * replace them with values from WindowsHelper.GetOsVersion or RtlGetVersion. The release selects
 * ProductName, and for Vista or later the product type from GetProductInfo selects Edition.
 * DisplayName joins these into one readable string on every read, while fields that detection
 * never reaches keep their initial Unknown, "Unknown", empty or zero values.
 */
using System;

namespace Logging
{
    public class WindowsVersion
    {
        /// <summary>
        /// The &gt;= WinVista check in DetectVersion relies on this declaration order. Every member
        /// from WinVista on gets an edition lookup, and Unknown, being -1, sorts below all of them,
        /// so a new release must be declared after WinVista to get one.
        /// </summary>
        public enum WindowsRelease
        {
            Win95, // Win95
            Win95OSR1,
            Win95OSR2,
            Win98, // Win98
            Win98SE,
            WinME,
            WinNT351,
            WinNT4, // WinNT4
            Win2000, // Win2000
            WinXP,
            Win2003,
            WinVista, // WinVista
            Win7, // Win7
            Win2008,
            Win2008R2,
            Win2012,
            Win2012R2,
            Win8, // Win8
            Win81,
            Win10,
            Win2016, // Win10_Server
            Win2019,
            Win11,
            Unknown = -1
        };

        /// <summary>
        /// Stays Unknown when the platform or version matches no case in the detection methods, and
        /// DetectVersion then leaves ProductName as "Unknown" too.
        /// </summary>
        private static WindowsRelease release = WindowsRelease.Unknown;
        public static WindowsRelease Release
        { get { return release; } private set { release = value; } }

        private static string productName = "Unknown";
        public static string ProductName { get { return productName; } private set { productName = value; } }
        public static string DisplayName
        {
            get
            {
                // Turns the short name into a readable one, for example "Win8.1" into "Windows
                // 8.1" or "Win2008_R2" into "Windows 2008_R2"; underscores are kept.
                string name = ProductName.Replace("Win", "Windows ");
                if (!StringExtensions.IsNullOrEmpty(Edition))
                {
                    // Edition texts may carry a "Windows 10 " prefix, which is dropped so it does
                    // not repeat or contradict the release. On Win11 with edition "Windows 10 Pro"
                    // and version 10.0.22000, the result is "Windows 11 Pro (Version 10.0.22000)".
                    if (Edition.StartsWith("Windows 10 "))
                        name = name + " " + Edition.Replace("Windows 10 ", "");
                    else
                        name = name + " " + Edition;
                }
                // Without an edition, WinXP at 5.1.2600 yields "Windows XP (Version 5.1.2600)".
                return name + " (Version " + MajorVersion + "." + MinorVersion + "." + BuildNumber + ")";
            }
        }

        /// <summary>
        /// Set only by the GetProductInfo lookup in DetectVersion, so releases before WinVista
        /// never get an edition.
        /// </summary>
        private static string edition = "";
        public static string Edition
        { get { return edition; } private set { edition = value; } }
        private static int minorVersion = 0;
        public static int MinorVersion
        { get { return minorVersion; } private set { minorVersion = value; } }
        private static int majorVersion = 0;
        public static int MajorVersion
        { get { return majorVersion; } private set { majorVersion = value; } }
        private static int buildNumber = 0;
        public static int BuildNumber
        { get { return buildNumber; } private set { buildNumber = value; } }
        /// <summary>
        /// Set only in DetectModernRelease. On every other path it is still 0 when DetectVersion
        /// passes it to GetProductInfo, and the same holds for the minor field.
        /// </summary>
        private static int servicePackMajor = 0;
        public static int ServicePackMajor
        { get { return servicePackMajor; } private set { servicePackMajor = value; } }
        private static int servicePackMinor = 0;
        public static int ServicePackMinor
        { get { return servicePackMinor; } private set { servicePackMinor = value; } }

        /// <summary>
        /// Runs once before the first use of any static member, so every property already holds
        /// detected values when read. The Unknown check always passes here because release starts
        /// as Unknown. The instance exists only to call the instance detection methods, which write
        /// static state alone.
        /// </summary>
        static WindowsVersion()
        {
            if (Release == WindowsRelease.Unknown)
            {
                WindowsVersion detector = new WindowsVersion();
                detector.DetectVersion();
            }
        }

        /// <summary>
        /// The version fields and Release must be settled before the ProductName switch reads
        /// Release. The edition lookup comes last because it reads Release, both version numbers
        /// and the service pack fields.
        /// </summary>
        private void DetectVersion()
        {
            // These raw numbers are only defaults; DetectNtRelease and DetectModernRelease may
            // overwrite MajorVersion, MinorVersion and BuildNumber.
            System.OperatingSystem os = Environment.OSVersion;
            MajorVersion = os.Version.Major;
            MinorVersion = os.Version.Minor;
            BuildNumber = os.Version.Build;
            // Any platform other than Win32Windows and Win32NT leaves Release at Unknown.
            switch (os.Platform)
            {
                case PlatformID.Win32Windows:
                    DetectWin9xRelease(os);
                    break;
                case PlatformID.Win32NT:
                    DetectNtRelease(os);
                    break;
            }
            // Maps each release to its short name, and Unknown matches no case, so ProductName
            // keeps "Unknown". Some names differ from the member names, such as "Win95_OSR1" or
            // "Win8.1", and DisplayName relies on each of them starting with "Win".
            switch (Release)
            {
                case WindowsRelease.Win95:
                    ProductName = "Win95";
                    break;
                case WindowsRelease.Win95OSR1:
                    ProductName = "Win95_OSR1";
                    break;
                case WindowsRelease.Win95OSR2:
                    ProductName = "Win95_OSR2";
                    break;
                case WindowsRelease.Win98:
                    ProductName = "Win98";
                    break;
                case WindowsRelease.Win98SE:
                    ProductName = "Win98_SE";
                    break;
                case WindowsRelease.WinME:
                    ProductName = "WinME";
                    break;
                case WindowsRelease.WinNT351:
                    ProductName = "WinNT351";
                    break;
                case WindowsRelease.WinNT4:
                    ProductName = "WinNT4";
                    break;
                case WindowsRelease.Win2000:
                    ProductName = "Win2000";
                    break;
                case WindowsRelease.WinXP:
                    ProductName = "WinXP";
                    break;
                case WindowsRelease.Win2003:
                    ProductName = "Win2003";
                    break;
                case WindowsRelease.WinVista:
                    ProductName = "WinVista";
                    break;
                case WindowsRelease.Win7:
                    ProductName = "Win7";
                    break;
                case WindowsRelease.Win2008:
                    ProductName = "Win2008";
                    break;
                case WindowsRelease.Win2008R2:
                    ProductName = "Win2008_R2";
                    break;
                case WindowsRelease.Win2012:
                    ProductName = "Win2012";
                    break;
                case WindowsRelease.Win2012R2:
                    ProductName = "Win2012_R2";
                    break;
                case WindowsRelease.Win8:
                    ProductName = "Win8";
                    break;
                case WindowsRelease.Win81:
                    ProductName = "Win8.1";
                    break;
                case WindowsRelease.Win10:
                    ProductName = "Win10";
                    break;
                case WindowsRelease.Win2016:
                    ProductName = "Win2016";
                    break;
                case WindowsRelease.Win2019:
                    ProductName = "Win2019";
                    break;
                case WindowsRelease.Win11:
                    ProductName = "Win11";
                    break;
            }
            // The empty catch leaves Edition empty if anything in this block throws, so a failure
            // here cannot escape DetectVersion and the static constructor.
            try
            {
                // WinVista and every member declared after it take this branch; Unknown and the
                // earlier releases skip it.
                if (Release >= WindowsRelease.WinVista)
                {
                    int productType;
                    NativeMethods.GetProductInfo(MajorVersion, MinorVersion, ServicePackMajor, ServicePackMinor, out productType);
                    // Known product type codes map to fixed edition text, and five different codes
                    // all map to "Not supported".
                    switch (productType)
                    {
                        case 0x00000006:
                            Edition = "Business";
                            break;
                        case 0x00000010:
                            Edition = "Business N";
                            break;
                        case 0x00000012:
                            Edition = "HPC Edition";
                            break;
                        case 0x00000040:
                            Edition = "Server Hyper Core V";
                            break;
                        case 0x00000065:
                            Edition = "Windows 10 Home";
                            break;
                        case 0x00000063:
                            Edition = "Windows 10 Home China";
                            break;
                        case 0x00000062:
                            Edition = "Windows 10 Home N";
                            break;
                        case 0x00000064:
                            Edition = "Windows 10 Home Single Language";
                            break;
                        case 0x00000050:
                            Edition = "Server Datacenter (evaluation installation)";
                            break;
                        case 0x00000091:
                            Edition = "Server Datacenter, Semi-Annual Channel (core installation)";
                            break;
                        case 0x00000092:
                            Edition = "Server Standard, Semi-Annual Channel (core installation)";
                            break;
                        case 0x00000008:
                            Edition = "Server Datacenter (full installation. For Server Core installations of Windows Server 2012 and later, use the method, Determining whether Server Core is running.)";
                            break;
                        case 0x0000000C:
                            Edition = "Server Datacenter (core installation, Windows Server 2008 R2 and earlier)";
                            break;
                        case 0x00000027:
                            Edition = "Server Datacenter without Hyper-V (core installation)";
                            break;
                        case 0x00000025:
                            Edition = "Server Datacenter without Hyper-V (full installation)";
                            break;
                        case 0x00000079:
                            Edition = "Windows 10 Education";
                            break;
                        case 0x0000007A:
                            Edition = "Windows 10 Education N";
                            break;
                        case 0x00000004:
                            Edition = "Windows 10 Enterprise";
                            break;
                        case 0x00000046:
                            Edition = "Windows 10 Enterprise E";
                            break;
                        case 0x00000048:
                            Edition = "Windows 10 Enterprise Evaluation";
                            break;
                        case 0x0000001B:
                            Edition = "Windows 10 Enterprise N";
                            break;
                        case 0x00000054:
                            Edition = "Windows 10 Enterprise N Evaluation";
                            break;
                        case 0x0000007D:
                            Edition = "Windows 10 Enterprise 2015 LTSB";
                            break;
                        case 0x00000081:
                            Edition = "Windows 10 Enterprise 2015 LTSB Evaluation";
                            break;
                        case 0x0000007E:
                            Edition = "Windows 10 Enterprise 2015 LTSB N";
                            break;
                        case 0x00000082:
                            Edition = "Windows 10 Enterprise 2015 LTSB N Evaluation";
                            break;
                        case 0x0000000A:
                            Edition = "Server Enterprise (full installation)";
                            break;
                        case 0x0000000E:
                            Edition = "Server Enterprise (core installation)";
                            break;
                        case 0x00000029:
                            Edition = "Server Enterprise without Hyper-V (core installation)";
                            break;
                        case 0x0000000F:
                            Edition = "Server Enterprise for Itanium-based Systems";
                            break;
                        case 0x00000026:
                            Edition = "Server Enterprise without Hyper-V (full installation)";
                            break;
                        case 0x0000003C:
                            Edition = "Windows Essential Server Solution Additional";
                            break;
                        case 0x0000003E:
                            Edition = "Windows Essential Server Solution Additional SVC";
                            break;
                        case 0x0000003B:
                            Edition = "Windows Essential Server Solution Management";
                            break;
                        case 0x0000003D:
                            Edition = "Windows Essential Server Solution Management SVC";
                            break;
                        case 0x00000002:
                            Edition = "Home Basic";
                            break;
                        case 0x00000043:
                            Edition = "Not supported";
                            break;
                        case 0x00000005:
                            Edition = "Home Basic N";
                            break;
                        case 0x00000003:
                            Edition = "Home Premium";
                            break;
                        case 0x00000044:
                            Edition = "Not supported";
                            break;
                        case 0x0000001A:
                            Edition = "Home Premium N";
                            break;
                        case 0x00000022:
                            Edition = "Windows Home Server 2011";
                            break;
                        case 0x00000013:
                            Edition = "Windows Storage Server 2008 R2 Essentials";
                            break;
                        case 0x0000002A:
                            Edition = "Microsoft Hyper-V Server";
                            break;
                        case 0x0000007B:
                            Edition = "Windows 10 IoT Core";
                            break;
                        case 0x00000083:
                            Edition = "Windows 10 IoT Core Commercial";
                            break;
                        case 0x0000001E:
                            Edition = "Windows Essential Business Server Management Server";
                            break;
                        case 0x00000020:
                            Edition = "Windows Essential Business Server Messaging Server";
                            break;
                        case 0x0000001F:
                            Edition = "Windows Essential Business Server Security Server";
                            break;
                        case 0x00000068:
                            Edition = "Windows 10 Mobile";
                            break;
                        case 0x00000085:
                            Edition = "Windows 10 Mobile Enterprise";
                            break;
                        case 0x0000004D:
                            Edition = "Windows MultiPoint Server Premium (full installation)";
                            break;
                        case 0x0000004C:
                            Edition = "Windows MultiPoint Server Standard (full installation)";
                            break;
                        case 0x000000A1:
                            Edition = "Windows 10 Pro for Workstations";
                            break;
                        case 0x000000A2:
                            Edition = "Windows 10 Pro for Workstations N";
                            break;
                        case 0x00000030:
                            Edition = "Windows 10 Pro";
                            break;
                        case 0x00000045:
                            Edition = "Not supported";
                            break;
                        case 0x00000031:
                            Edition = "Windows 10 Pro N";
                            break;
                        case 0x00000067:
                            Edition = "Professional with Media Center";
                            break;
                        case 0x00000032:
                            Edition = "Windows Small Business Server 2011 Essentials";
                            break;
                        case 0x00000036:
                            Edition = "Server For SB Solutions EM";
                            break;
                        case 0x00000033:
                            Edition = "Server For SB Solutions";
                            break;
                        case 0x00000037:
                            Edition = "Server For SB Solutions EM";
                            break;
                        case 0x00000018:
                            Edition = "Windows Server 2008 for Windows Essential Server Solutions";
                            break;
                        case 0x00000023:
                            Edition = "Windows Server 2008 without Hyper-V for Windows Essential Server Solutions";
                            break;
                        case 0x00000021:
                            Edition = "Server Foundation";
                            break;
                        case 0x00000009:
                            Edition = "Windows Small Business Server";
                            break;
                        case 0x00000019:
                            Edition = "Small Business Server Premium";
                            break;
                        case 0x0000003F:
                            Edition = "Small Business Server Premium (core installation)";
                            break;
                        case 0x00000038:
                            Edition = "Windows MultiPoint Server";
                            break;
                        case 0x0000004F:
                            Edition = "Server Standard (evaluation installation)";
                            break;
                        case 0x00000007:
                            Edition = "Server Standard (full installation. For Server Core installations of Windows Server 2012 and later, use the method, Determining whether Server Core is running.)";
                            break;
                        case 0x0000000D:
                            Edition = "Server Standard (core installation, Windows Server 2008 R2 and earlier)";
                            break;
                        case 0x00000028:
                            Edition = "Server Standard without Hyper-V (core installation)";
                            break;
                        case 0x00000024:
                            Edition = "Server Standard without Hyper-V";
                            break;
                        case 0x00000034:
                            Edition = "Server Solutions Premium";
                            break;
                        case 0x00000035:
                            Edition = "Server Solutions Premium (core installation)";
                            break;
                        case 0x0000000B:
                            Edition = "Starter";
                            break;
                        case 0x00000042:
                            Edition = "Not supported";
                            break;
                        case 0x0000002F:
                            Edition = "Starter N";
                            break;
                        case 0x00000017:
                            Edition = "Storage Server Enterprise";
                            break;
                        case 0x0000002E:
                            Edition = "Storage Server Enterprise (core installation)";
                            break;
                        case 0x00000014:
                            Edition = "Storage Server Express";
                            break;
                        case 0x0000002B:
                            Edition = "Storage Server Express (core installation)";
                            break;
                        case 0x00000060:
                            Edition = "Storage Server Standard (evaluation installation)";
                            break;
                        case 0x00000015:
                            Edition = "Storage Server Standard";
                            break;
                        case 0x0000002C:
                            Edition = "Storage Server Standard (core installation)";
                            break;
                        case 0x0000005F:
                            Edition = "Storage Server Workgroup (evaluation installation)";
                            break;
                        case 0x00000016:
                            Edition = "Storage Server Workgroup";
                            break;
                        case 0x0000002D:
                            Edition = "Storage Server Workgroup (core installation)";
                            break;
                        case 0x00000001:
                            Edition = "Ultimate";
                            break;
                        case 0x00000047:
                            Edition = "Not supported";
                            break;
                        case 0x0000001C:
                            Edition = "Ultimate N";
                            break;
                        case 0x00000000:
                            Edition = "An unknown product";
                            break;
                        case 0x00000011:
                            Edition = "Web Server (full installation)";
                            break;
                        case 0x0000001D:
                            Edition = "Web Server (core installation)";
                            break;
                        default:
                            // Unmapped codes are kept as eight-digit uppercase hex, so 0xB4
                            // becomes "0x000000B4".
                            Edition = string.Format("0x{0:X8}", productType); // Hex output
                            break;
                    }
                }
            }
            catch { }
        }

        /// <summary>
        /// Handles the 9x family by minor version alone. Minor 0 selects Win95, 10 takes the Win98
        /// branch and 90 selects WinME. Any other minor value leaves Release at Unknown.
        /// </summary>
        private void DetectWin9xRelease(System.OperatingSystem os)
        {
            switch (os.Version.Minor)
            {
                case 0:
                    Release = WindowsRelease.Win95;
                    break;
                case 10:
                    int revision = os.Version.Revision;
                    string revisionText = revision.ToString();
                    if (revisionText == "2222A")
                        Release = WindowsRelease.Win98SE;
                    else
                        Release = WindowsRelease.Win98;
                    break;
                case 90:
                    Release = WindowsRelease.WinME;
                    break;
            }
        }

        /// <summary>
        /// Refines the NT version numbers and then picks the release from major, minor and a
        /// product type. For 6.0 to 6.2, product type 1 selects the client release and any other
        /// value, including 0 from a failed query, selects the server one.
        /// </summary>
        private void DetectNtRelease(System.OperatingSystem os)
        {
            MajorVersion = os.Version.Major;
            MinorVersion = os.Version.Minor;
            int productType = 0;
            // For 6.2 and above, the numbers and product type come from
            // WindowsHelper.GetOsVersion. If it returns false, the Environment values stay and
            // productType stays 0, which then leads to the server branches or to Unknown below.
            if (MajorVersion == 6 && MinorVersion >= 2)
            {
                int major, minor;
                // A true result overrides both numbers, so the switch sees what GetOsVersion
                // reports. A reading of 6.2 from Environment can become 10.0 and then go to
                // DetectModernRelease.
                if (WindowsHelper.GetOsVersion(out major, out minor, out productType))
                {
                    MajorVersion = major;
                    MinorVersion = minor;
                }
            }
            else
            {
                // Older versions read the product type through GetVersionEx. The structure's Size
                // must be set to its marshalled size before the call, and a failed call leaves
                // productType at 0.
                NativeMethods.OsVersionInfo info = new NativeMethods.OsVersionInfo();
                info.Size = System.Runtime.InteropServices.Marshal.SizeOf(typeof(NativeMethods.OsVersionInfo));
                if (NativeMethods.GetVersionEx(ref info))
                    productType = (int)info.ProductType;
            }
            // Majors 3 and 4 map regardless of minor, while 5 and 6 consult the minor version and
            // leave Release at Unknown for an unmatched one. Major 10 goes to DetectModernRelease,
            // and any other major leaves Release at Unknown.
            switch (MajorVersion)
            {
                case 3:
                    Release = WindowsRelease.WinNT351;
                    break;
                case 4:
                    Release = WindowsRelease.WinNT4;
                    break;
                case 5:
                    switch (MinorVersion)
                    {
                        case 0:
                            Release = WindowsRelease.Win2000;
                            break;
                        case 1:
                            Release = WindowsRelease.WinXP;
                            break;
                        case 2:
                            Release = WindowsRelease.Win2003;
                            break;
                    }
                    break;
                case 6:
                    switch (MinorVersion)
                    {
                        case 0:
                            if (productType == 1)
                                Release = WindowsRelease.WinVista;
                            else
                                Release = WindowsRelease.Win2008;
                            break;
                        case 1:
                            if (productType == 1)
                                Release = WindowsRelease.Win7;
                            else
                                Release = WindowsRelease.Win2008R2;
                            break;
                        case 2:
                            if (productType == 1)
                                Release = WindowsRelease.Win8;
                            else
                                Release = WindowsRelease.Win2012;
                            break;
                        // For 6.3 only product types 1 and 3 are recognised; any other value,
                        // including 0 from a failed query, leaves Release at Unknown.
                        case 3:
                            if (productType == 1)
                                Release = WindowsRelease.Win81;
                            else if (productType == 3)
                                Release = WindowsRelease.Win2012R2;
                            break;
                        // 6.4 is handed to DetectModernRelease only for product type 1; otherwise
                        // Release stays Unknown.
                        case 4:
                            if (productType == 1)
                                DetectModernRelease();
                            break;
                    }
                    break;
                case 10:
                    DetectModernRelease();
                    break;
            }
        }

        /// <summary>
        /// Returns the native IsOS result for the code shown, and IsClient negates a fresh call of
        /// it.
        /// </summary>
        public static bool IsServer()
        {
            return NativeMethods.IsOS(29);
        }

        public static bool IsClient()
        {
            return !IsServer();
        }
        /// <summary>
        /// Re-reads version data through RtlGetVersion and picks among Win10, Win11, Win2016 and
        /// Win2019. It overwrites BuildNumber and the service pack fields but not MajorVersion or
        /// MinorVersion. Because it is internal, a later direct call changes Release without
        /// recomputing ProductName or Edition.
        /// </summary>
        internal static void DetectModernRelease()
        {
            NativeMethods.OsVersionInfo info = new NativeMethods.OsVersionInfo();
            info.Size = System.Runtime.InteropServices.Marshal.SizeOf(typeof(NativeMethods.OsVersionInfo));
            NativeMethods.RtlGetVersion(ref info);
            // Replaces the build read from Environment.OSVersion, so DisplayName and the build
            // checks below both use the RtlGetVersion build.
            BuildNumber = info.BuildNumber;
            ServicePackMajor = info.ServicePackMajor;
            ServicePackMinor = info.ServicePackMinor;
            // The client or server choice comes from IsServer, not from the product type that
            // DetectNtRelease used.
            if (IsClient())
            {
                Release = WindowsRelease.Win10;
                // Only a major version above 6 in the RtlGetVersion data is split further;
                // otherwise Win10 stands. Build 22000 and above maps to Win11, so 22621 gives
                // Win11 and 19045 gives Win10.
                if (info.MajorVersion > 6)
                {
                    if (BuildNumber >= 22000)
                        Release = WindowsRelease.Win11;
                    else
                        Release = WindowsRelease.Win10;
                }
            }
            else
            {
                // Servers start at Win2016, which also stands when info.MajorVersion is 6 or less.
                Release = WindowsRelease.Win2016;
                if (info.MajorVersion > 6)
                {
                    // Only build 17763 selects Win2019; 14393 and every other build, newer ones
                    // included, stay Win2016.
                    switch (BuildNumber)
                    {
                        case 14393:
                            Release = WindowsRelease.Win2016;
                            break;
                        case 17763:
                            Release = WindowsRelease.Win2019;
                            break;
                    }
                }
            }
        }
    }
};
