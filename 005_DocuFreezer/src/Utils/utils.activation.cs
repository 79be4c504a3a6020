/*
 * Checks a product's serial number and activation key against this machine and user and saves the
 * key. The serial is read from HKLM, falling back to the 32-bit registry view on 64-bit processes.
 * The activation key is read from and written to HKCU under the same product path. Validation
 * normalizes the serial, decodes it as base-33 pairs, decrypts it with a key built from the
 * product name and major version, and checks a CRC. The activation key is hex decrypted with the
 * auth ID built from the volume serial number, machine name and user name, and it must equal the
 * serial without dashes.
 */
using System;
using Microsoft.Win32;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Runtime.InteropServices;
using System.Globalization;

namespace Utils
{
    public class Activation
    {
        public Activation(string productName, int versionMajor, int versionMinor)
        {
            this.productName = productName;
            this.versionMajor = versionMajor;
            this.versionMinor = versionMinor;
        }

        /// <summary>
        /// True when no activation is needed: activation is disabled for the key or has already
        /// been done.
        /// </summary>
        public bool Done()
        {
            var check = Check();
            return (check == RC.ActivationDisabledForThisKey || check == RC.ActivationAlreadyDone);
        }

        public RC Check(int group_length = 6)
        {
            var actKey = ReadActKey(GetRegPath());
            return Check(actKey, group_length);
        }

        /// <summary>
        /// Uses the serial from the registry grouped by group_length and the current auth ID;
        /// actKey is the stored or entered activation key.
        /// </summary>
        public RC Check(string actKey, int group_length = 6)
        {
            string serial = GetSerial(group_length);
            if (serial == "")
            {
                return RC.BadOrMissingKey;
            }

            return DoCheck(serial, GetAuthID(), actKey);
        }

        /// <summary>
        /// Checks run in a fixed order: an invalid or blacklisted serial fails first, then the
        /// disabled status is checked, and only then the activation key.
        /// </summary>
        private RC DoCheck(string serial, string authID, string actKey)
        {
            uint extraData = 0;
            if (!Validate(serial, ref extraData) || IsKeyBlocked(serial))
            {
                return RC.BadOrMissingKey;
            }

            if (!GetActStatus(extraData))
            {
                return RC.ActivationDisabledForThisKey;
            }

            if (CheckActivationKey(actKey, serial, authID))
            {
                return RC.ActivationAlreadyDone;
            }

            return RC.NeedActivation;
        }

        /// <summary>
        /// Stores the key under HKCU; "%20" is turned back into spaces first. Any registry failure
        /// returns false instead of throwing.
        /// </summary>
        public bool SaveActivationKey(string key)
        {
            if (String.IsNullOrEmpty(key))
            {
                return false;
            }
            try
            {
                key = key.Replace("%20", " ");
                Registry.SetValue(baseHKey + "\\" + GetRegPath(), ActivationKeyName, key);
            }
            catch
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Dashes are removed from the serial and the auth ID, so grouping does not matter; the
        /// decoded key must equal the plain serial.
        /// </summary>
        private bool CheckActivationKey(string actKey, string key, string authID)
        {
            if (actKey == "" || key == "")
            {
                return false;
            }
            key = key.Replace("-", "");
            authID = authID.Replace("-", "");
            actKey = DecodeKey(actKey, authID);
            return (actKey == key);
        }

        /// <summary>
        /// Reads the key as hex byte pairs after removing dashes, then decrypts it with password.
        /// An odd length or any invalid hex digit gives "", which never matches.
        /// </summary>
        private string DecodeKey(string key, string password)
        {
            try
            {
                key = key.Replace("-", "");
                if ((key.Length & 1) != 0)
                {
                    return "";
                }

                var bytes = new byte[(key.Length) / 2];
                for (int i = 0; i < bytes.Length; i++)
                {
                    bytes[i] = Convert.ToByte(key.Substring(i * 2, 2), 16);
                }
                GammaEncryption xlat = new GammaEncryption(password);
                xlat.Decrypt(bytes);

                return Encoding.ASCII.GetString(bytes);
            }
            catch
            {

            }
            return "";
        }

        private bool Validate(string serial, ref uint extraData)
        {
            try
            {
                return DoValidate(serial, ref extraData);
            }
            catch
            {
            }

            return false;
        }

        /// <summary>
        /// Maps '0'-'9' to 0-9 and letters to 10 upward; after normalization the highest digit that
        /// can occur is 'W', which is 32.
        /// </summary>
        private int Digit33(char c)
        {
            if ((c >= '0' && c <= '9'))
            {
                return c - '0';
            }
            return 10 + (c - 'A');
        }

        /// <summary>
        /// Reads digits in base 33: "10" gives 33 and "1A" gives 43. The cast keeps only the low 8
        /// bits of the sum.
        /// </summary>
        private byte Str2Radix33Byte(string from)
        {
            int c = 0;
            foreach (var ch in from)
            {
                c = c * 33 + Digit33(ch);
            }
            return (byte)c;
        }

        /// <summary>
        /// Decodes the serial into bytes and checks its header CRC, returning the header's
        /// extraData on success. Any character outside the separators, digits and letters makes it
        /// invalid.
        /// </summary>
        private bool DoValidate(string serial, ref uint extraData)
        {
            // нормализуем ключ
            string key = "";
            serial = serial.ToUpper();
            foreach (var ch in serial)
            {
                char c = ch;
                // X, Y and Z become I, L and O, while real I, L and O become 1, 1 and 0. The
                // switch reads the original character, so the two mappings never chain.
                switch (ch)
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
                        c = 'I';
                        break;
                    case 'Y':
                        c = 'L';
                        break;
                    case 'Z':
                        c = 'O';
                        break;

                    case 'I':
                    case 'L':
                        c = '1';
                        break;
                    case 'O':
                        c = '0';
                        break;

                    default:
                        if (c < '0' || c > '9')
                        {
                            if (c < 'A' || c > 'Z')
                            {
                                return false;
                            }
                        }
                        break;
                }

                key += c;
            }
            int size = Marshal.SizeOf(typeof(SerialHdr));
            // At least two characters per header byte are needed, and an even count, because each
            // byte comes from one pair.
            if (key.Length < size * 2 || (key.Length & 1) != 0)
            {
                return false;
            }

            var bytes = new byte[(key.Length) / 2];
            for (int i = 0; i < bytes.Length; i++)
            {
                bytes[i] = Str2Radix33Byte(key.Substring(i * 2, 2));
            }
            GammaEncryption xlat = new GammaEncryption(string.Format("{0} [{1}]", productName, versionMajor));
            xlat.Decrypt(bytes);

            var serialHdr = Func.BytesToStruct<SerialHdr>(bytes);
            uint oldCRC = serialHdr.crc;
            // The CRC is computed over all bytes with the stored CRC field replaced by MAGIC32,
            // then compared with the value read out.
            serialHdr.crc = MAGIC32;
            Array.Copy(Func.StructToBytes(serialHdr), bytes, size);
            if (oldCRC != Func.CRCUpdate(0, bytes))
            {
                return false;
            }

            extraData = serialHdr.extraData;
            return true;
        }

        /// <summary>
        /// Only ACTIVATION_DISABLED1 has a zero low byte, so it alone gives false;
        /// ACTIVATION_ENABLED and every unknown value give true.
        /// </summary>
        private bool GetActStatus(uint extraData)
        {
            switch (extraData)
            {
                // именно в таком порядке!
                case ACTIVATION_DISABLED1: break;  // стандарт фирмы
                case ACTIVATION_ENABLED:   break;
                default:
                    extraData = ACTIVATION_ENABLED;
                    break;
            }
            return ACTIVATE == (extraData & ACTIVATE);
        }

        private string GetRegPath()
        {
            return string.Format("SOFTWARE\\zenbeZo\\{0}", productName);
        }

        /// <summary>
        /// Returns the normalized serial with a dash after every group_length characters, for
        /// example "ABCDEF-GH2345" for twelve characters and a length of 6. A group length of zero
        /// or less, or one longer than the serial, returns it without grouping; a missing value
        /// returns "".
        /// </summary>
        public string GetSerial(int group_length = 6)
        {
            string result = "";
            try
            {
                object v = Registry.GetValue(Registry.LocalMachine + "\\" + GetRegPath(), serialTag, "");
                result = v as string;

                if (result.IsNullOrEmpty() && IntPtr.Size == 8)
                {
                    v = Win32.RegGetValue(RegistryHive.LocalMachine, GetRegPath(), serialTag, "", RegistryView.Registry32);
                    result = v as string;
                }
            }
            catch
            {

            }

            if (result.IsNullOrEmpty())
            {
                return "";
            }

            result = NormalizeSerial(result);
            int length = result.Length;

            if (group_length <= 0 || group_length > length)
                return result;


            string result2 = "";

            for (var i = 0; i < length; i++)
            {
                if (i != 0)
                {
                    if (i % group_length == 0)
                    {
                        result2 += '-';
                    }
                }
                result2 += result[i];
            }

            return result2;
        }

        private string NormalizeSerial(string key)
        {
            // нормализуем ключ
            key = key.ToUpper();
            string normKey = "";
            foreach (var ch in key)
            {
                char c = ch;
                switch (ch)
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

                    case 'I':
                    case 'L':
                        c = '1';
                        break;
                    case 'O':
                        c = '0';
                        break;
                }

                normKey += c;
            }
            return normKey;
        }

        /// <summary>
        /// Reads from HKCU; a missing value gives null, not "".
        /// </summary>
        private string ReadActKey(string regPath)
        {
            try
            {
                object v = Registry.GetValue(baseHKey + "\\" + regPath, ActivationKeyName, "");
                return v as string;
            }
            catch
            {
            }
            return "";
        }

        public void AppendSerialToBlackList(string serial)
        {
            blackList.Add(serial);
        }

        /// <summary>
        /// Compares the serial exactly as passed, ignoring case, so blacklist entries must use the
        /// same dash grouping as Check's serial.
        /// </summary>
        private bool IsKeyBlocked(string serial)
        {
            if (String.IsNullOrEmpty(serial) || blackList.Count == 0)
            {
                return false;
            }

            if (blackList.Any(x => x.Equals(serial, StringComparison.InvariantCultureIgnoreCase)))
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Builds the activation request from the grouped serial, the auth ID and the Windows name
        /// with an x64 or x32 suffix.
        /// </summary>
        public string GetUrl()
        {
            string winName = OSVersionInfo.ProductName + (Environment.Is64BitOperatingSystem ? "x64" : "x32");
            return ActivationUrl + "?RegKey=" + GetSerial() + "&AuthID=" + GetAuthID() + "&WinVer=" + winName;
        }

        /// <summary>The activation server's address (the setting ActivationUrl of the program).</summary>
        public string ActivationUrl { get; set; } = "https://activation.example/activation.php";

        /// <summary>
        /// Produces "0000000000000000-VVVVVVVV-MMMMMMMM-UUUUUUUU": the system volume serial, then
        /// the CRCs of the machine name and the user name, each as 8 hex digits.
        /// </summary>
        public string GetAuthID()
        {
            return GetHardwareID() + "-" + GetUserIDAsString();
        }

        private string GetUserIDAsString()
        {
            string localName = Environment.MachineName;
            string currentName = Environment.UserName;
            uint crc_by_local = Func.CRCUpdate(0, Encoding.UTF8.GetBytes(localName));
            uint crc_by_current = Func.CRCUpdate(0, Encoding.UTF8.GetBytes(currentName));
            return String.Format("{0:X8}-{1:X8}", crc_by_local, crc_by_current);
        }

        /// <summary>
        /// Uses the serial number of the volume holding the system directory; if the query fails,
        /// that part is all zeros.
        /// </summary>
        private static string GetHardwareID()
        {
            uint serialNum;
            uint maxCompLength;
            NativeMethods.FileSystemFeature flags;
            bool success = NativeMethods.GetVolumeInformation(Path.GetPathRoot(Environment.SystemDirectory), null, 0
                                                                 , out serialNum, out maxCompLength, out flags, null, 0);
            if (success)
            {
                return String.Format("0000000000000000-{0:X8}", serialNum);
            }

            return "0000000000000000-00000000";
        }

        /// <summary>
        /// Packed to exactly 12 bytes, which sets the minimum serial length of 24 characters in
        /// DoValidate.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct SerialHdr
        {
            public uint rnd;
            public uint crc;
            public uint extraData;
        }

        /// <summary>
        /// The CRC of the hardware ID without dashes, as 8 hex digits.
        /// </summary>
        private static string GetHardwareCRCAsString() // АПП для записи в реестр
        {
            var adpString = GetHardwareID().Replace("-", "");
            uint crc32 = Func.CRCUpdate(0, Encoding.UTF8.GetBytes(adpString));
            return string.Format("{0:X8}", crc32);
        }

        public enum ServerRC
        {
            idErrSerialBlocked = 0,
            idErrPaymentNotReceived,
            idErrActLimitExceeded,
            idErrUnexpInputDataFmt,
            idErrUnexpDBErr,
            idErrUnknownErr
        }

        public enum RC
        {
            BadOrMissingKey,
            ActivationDisabledForThisKey,
            ActivationAlreadyDone,
            NeedActivation
        }

        private const string ActivationKeyName = "ActKey";
        private const int SerialGroupLength = 6;

        private const uint ACTIVATE = 0xFF;
        private const uint ACTIVATION_DISABLED1 = 0x43445500; // стандарт фирмы
        private const uint ACTIVATION_ENABLED = 0x434455FF;
        private const uint MAGIC32 = 0xFC0DEF04;

        private List<string> blackList = new List<string>();
        protected readonly string productName;
        protected readonly int versionMajor, versionMinor;

        private const string serialTag = "Serial";
        private static readonly RegistryKey baseHKey = Registry.CurrentUser;

        /// <summary>
        /// Fills the format in this order: title, major and minor version, hardware CRC, Windows
        /// name, culture, license text directly followed by custom_data, then regkey or "".
        /// </summary>
        public static string GetUserAgent(string title, int verMajor, int verMinor, string liсense, int custom_data, string regkey)
        {
            string winName = OSVersionInfo.ProductName + (Environment.Is64BitOperatingSystem ? "x64" : "x32");
            string format = "{0} {1}.{2}.{3} ({4}; {5}; {6}{7}) {8}";
            return string.Format(format, title, verMajor, verMinor,
                GetHardwareCRCAsString(), winName, CultureInfo.CurrentCulture.Name, liсense, custom_data, regkey?? "");
        }
    }
}
