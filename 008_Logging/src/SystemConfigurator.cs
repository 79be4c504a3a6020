/*
 * Windows setup and licensing helpers. Execute rewrites the default-printer entry of the windows
 * profile section. AddToSystemPath appends a directory to the user and machine PATH values and
 * broadcasts an environment setting change. VerifyProductKey normalises a key into bytes, runs
 * them through a KeySchedule keyed by product name and major version, and compares a header
 * checksum. Each public entry point delegates to a private core method that catches exceptions and
 * returns false instead of throwing.
 */
using System.Linq;

namespace Logging
{
    public class SystemConfigurator
    {
        private const int WmSettingChange = 0x1A;
        private const int SmtoAbortIfHung = 2;

        /// <summary>
        /// The bool from RefreshDefaultPrinter is discarded, so callers do not see a failure.
        /// </summary>
        public static void Execute()
        {
            RefreshDefaultPrinter();
        }

        /// <summary>
        /// Returns false for an empty argument, a version without a '.' or one that does not parse,
        /// a malformed key, or a checksum mismatch.
        /// </summary>
        public static bool VerifyProductKey([System.Runtime.InteropServices.MarshalAs(
            System.Runtime.InteropServices.UnmanagedType.LPWStr)] string productKey,
            [System.Runtime.InteropServices.MarshalAs(
                System.Runtime.InteropServices.UnmanagedType.LPWStr)] string productName,
            [System.Runtime.InteropServices.MarshalAs(
                System.Runtime.InteropServices.UnmanagedType.LPWStr)] string version)
        {
            return VerifyProductKeyCore(productKey, productName, version);
        }

        public static bool AddToSystemPath([System.Runtime.InteropServices.MarshalAs(
                System.Runtime.InteropServices.UnmanagedType.LPWStr)] string directory) => AddToPathCore(directory);

        /// <summary>
        /// Reads a profile value into result, writing at most size characters. defaultValue is
        /// copied when the key is absent.
        /// </summary>
        [System.Runtime.InteropServices.DllImport("kernel32.dll", EntryPoint = "GetProfileStringW", CharSet = System.Runtime.InteropServices.
            CharSet.Unicode, SetLastError = true)]
        private static extern uint GetProfileString(string section, string key, string defaultValue, System.Text.StringBuilder result, int size);

        [System.Runtime.InteropServices.DllImport("kernel32.dll", EntryPoint = "WriteProfileStringW", CharSet = System.Runtime.InteropServices.
            CharSet.Unicode, SetLastError = true)]
        private static extern bool WriteProfileString(string section, string key, string value);

        /// <summary>
        /// Reads windows/device and writes the same value back. When WriteProfileString reports
        /// failure, the value is written straight to the matching registry value under
        /// HKEY_CURRENT_USER. If the entry is absent, the "*" default is what gets written back.
        /// Any exception gives false.
        /// </summary>
        [System.Reflection.Obfuscation(Feature = "Virtualization", Exclude = false)]
        private static bool RefreshDefaultPrinter()
        {
            try
            {
                System.Text.StringBuilder device = new System.Text.StringBuilder(1024);
                GetProfileString("windows", "device", "*", device, device.Capacity);
                if (!WriteProfileString("windows", "device", device.ToString()))
                {
                    Microsoft.Win32.Registry.SetValue("HKEY_CURRENT_USER\\Software\\Microsoft\\Windows NT\\CurrentVersion\\Windows",
                        "device", device.ToString());
                }

                return true;
            }
            catch {}

            return false;
        }

        /// <summary>
        /// Validates the inputs and reduces version to its integer part before CheckKey: "2.7"
        /// gives major 2, and truncation toward zero turns "-1.5" into -1. Exceptions are passed as
        /// text to WindowsHelper.GetDebugValue, and the result is then false.
        /// </summary>
        [System.Reflection.Obfuscation(Feature = "Virtualization", Exclude = false)]
        private static bool VerifyProductKeyCore(string productKey, string productName, string version)
        {
            try
            {
                if (StringExtensions.IsNullOrEmpty(productKey) || StringExtensions.IsNullOrEmpty(productName) || StringExtensions.IsNullOrEmpty(version)) { return false; }

                // A version such as "2" with no dot is rejected even though it would parse.
                if (!version.Contains(".") ||
                    !decimal.TryParse(version, System.Globalization.NumberStyles.Any,
                        System.Globalization.CultureInfo.InvariantCulture, out decimal versionNumber))
                {
                    return false;
                }

                return CheckKey(productName, (int) System.Math.Truncate(versionNumber), productKey);
            }
            catch (System.Exception exception)
            {
                WindowsHelper.GetDebugValue(exception.ToString());
            }

            return false;
        }

        /// <summary>
        /// Sequential layout with Pack = 1 makes Marshal.SizeOf report 12 bytes for the three
        /// uints, and that sets the minimum decoded key length in CheckKey.
        /// </summary>
        [System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack = 1)]
        internal struct KeyHeader
        {
            internal uint HeaderValue, Seed, Checksum;
        }

        /// <summary>
        /// Updates the User target and then Machine. A target whose PATH is missing or empty is
        /// left alone rather than created. Writing the Machine value needs administrative rights,
        /// and an exception there returns false after the User value has already changed. The
        /// closing broadcast of the "Environment" setting change waits up to 5000 ms.
        /// </summary>
        [System.Reflection.Obfuscation(Feature = "Virtualization", Exclude = false)]
        private static bool AddToPathCore(string directory)
        {
            PathHolder holder;
            holder.Path = directory;
            try
            {
                foreach (var target in new[]
                {
                    System.EnvironmentVariableTarget.User, System.EnvironmentVariableTarget.Machine
                })
                {
                    var path = System.Environment.GetEnvironmentVariable("path", target);
                    if (!StringExtensions.IsNullOrEmpty(path))
                    {
                        path = MergePath(path, ref holder);
                        System.Environment.SetEnvironmentVariable("path", path, target);
                    }
                }

                NativeMethods.SendMessageTimeout(new System.IntPtr(0xffff), WmSettingChange, (System.UIntPtr) 0, "Environment", SmtoAbortIfHung,
                    5000, out System.UIntPtr _);
                return true;
            }
            catch {}

            return false;
        }

        /// <summary>
        /// Carries the directory into MergePath by reference.
        /// </summary>
        [System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Auto)]
        private struct PathHolder
        {
            public string Path;
        }

        /// <summary>
        /// Splits PATH on ';', dropping empty entries, appends the new directory, and removes
        /// case-insensitive duplicates while keeping first occurrences in order. So "C:\A;;c:\b"
        /// plus "C:\B" gives "C:\A;c:\b".
        /// </summary>
        private static string MergePath(string path, ref PathHolder holder)
        {
            var entries =
                new System.Collections.Generic.List<string>(path.Split(new[] {';'},
                    System.StringSplitOptions.RemoveEmptyEntries)) {holder.Path};
            return string.Join(";",
                entries.Distinct(System.StringComparer.InvariantCultureIgnoreCase));
        }

        /// <summary>
        /// Keeps the top 24 bits and XORs in the low byte shifted left by 17, so the result's low 8
        /// bits are always 0, matching the masked checksum it is compared with. For example,
        /// 0x000000FF gives 0x01FE0000.
        /// </summary>
        internal static uint ShiftChecksum(uint value) => (value & 0xffffff00) ^ ((value & 0xff) << 17);

        private static bool CheckKey(string productName, int majorVersion, string productKey)
        {
            string digits = "";
            productKey = productKey.ToUpper();
            foreach (char character in productKey)
            {
                char current = character;
                switch (current)
                {
                    case ' ':
                    case '*':
                    case '+':
                    case ',':
                    case '-':
                    case '.':
                    case '/':
                    case ':':
                    case ';':
                    case '\\':
                        continue;
                    case 'X':
                        current = 'I';
                        break;
                    case 'Y':
                        current = 'L';
                        break;
                    case 'Z':
                        current = 'O';
                        break;
                    case 'I':
                    case 'L':
                        current = '1';
                        break;
                    case 'O':
                        current = '0';
                        break;
                    default:
                        if (current < '0' || current > '9')
                        {
                            if (current < 'A' || current > 'Z')
                            {
                                return false;
                            }
                        }

                        break;
                }

                digits += current;
            }

            var headerSize = System.Runtime.InteropServices.Marshal.SizeOf(typeof(KeyHeader));
            // Requires an even symbol count of at least twice the header size, 24 with the 12-byte
            // KeyHeader, because each pair becomes one byte.
            if (digits.Length < headerSize * 2 || (digits.Length & 0x1) != 0) { return false; }

            var data = new byte[digits.Length / 2];
            for (var index = 0; index < data.Length; index++)
            {
                data[index] = HexToByte(digits.Substring(index * 2, 2));
            }

            // The schedule key is the product name followed by the major version in brackets, for
            // example "Tool [2]".
            var schedule = new KeySchedule(string.Format("{0} [{1}]", productName, majorVersion));
            schedule.d(data);
            var header = ByteArrayHelper.P<KeyHeader>(data);
            // Only the top 24 bits of the stored checksum are compared. The field is then
            // overwritten with a fixed value, and the header bytes are copied back over the start
            // of data before ByteArrayHelper.x(0, data) is passed through ShiftChecksum.
            var checksum = header.Checksum & 0xffffff00;
            header.Checksum = 988523685u;
            System.Array.Copy(ByteArrayHelper.m(header), data, headerSize);
            return checksum == ShiftChecksum(ByteArrayHelper.x(0, data));
        }

        /// <summary>
        /// Maps '0' to '9' to 0 to 9 and each letter to 10 plus its offset from 'A'. 'W', the
        /// highest letter that can arrive after normalisation, gives 32.
        /// </summary>
        internal static int HexDigitValue(char digit) => (digit >= '0' && digit <= '9') ? digit - '0' : 10 + digit - 'A';

        /// <summary>
        /// Combines the two symbols in base 33, as first * 33 + second, and keeps the low 8 bits.
        /// "1A" gives 1 * 33 + 10 = 43, while "WW" gives 1088 and truncates to 64.
        /// </summary>
        internal static byte HexToByte(string text)
        {
            int value = 0;
            foreach (var digit in text) { value = (value * 33) + HexDigitValue(digit); }

            return (byte) value;
        }
    }
}
