using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using Microsoft.Win32;

namespace Logging
{
    /// <summary>
    /// Registry, process, version and COM-registration helpers over the Windows API. They return a
    /// neutral value (false, null, the default) instead of throwing.
    /// </summary>
    public static class WindowsHelper
    {
        /// <summary>
        /// Returns defaultValue when the key or value is absent or access throws.
        /// </summary>
        public static object GetRegistryValue(RegistryHive hive, string path, string name, object defaultValue, RegistryView view)
        {
            try
            {
                using (RegistryKey baseKey = RegistryKey.OpenBaseKey(hive, view))
                using (RegistryKey key = baseKey.OpenSubKey(path))
                {
                    if (key != null)
                        return key.GetValue(name, defaultValue);
                }
            }
            catch
            {
            }
            return defaultValue;
        }

        /// <summary>
        /// As GetRegistryValue; a value that is not a string also gives defaultValue.
        /// </summary>
        public static string GetRegistryString(RegistryHive hive, string path, string name, string defaultValue, RegistryView view)
        {
            return GetRegistryValue(hive, path, name, defaultValue, view) as string ?? defaultValue;
        }

        /// <summary>
        /// Text of the last Win32 error of this thread.
        /// </summary>
        public static string GetLastErrorMessage()
        {
            return new Win32Exception(Marshal.GetLastWin32Error()).Message;
        }

        /// <summary>
        /// Writes a diagnostic message to the trace listeners (the debugger output by default).
        /// </summary>
        public static void GetDebugValue(string message)
        {
            Trace.WriteLine(message);
        }

        /// <summary>
        /// The real OS version and product type (1 workstation, 2 domain controller, 3 server) from
        /// RtlGetVersion, which, unlike GetVersionEx, is not capped by the application manifest.
        /// </summary>
        public static bool GetOsVersion(out int major, out int minor, out int productType)
        {
            major = minor = productType = 0;
            try
            {
                NativeMethods.OsVersionInfo info = new NativeMethods.OsVersionInfo();
                info.Size = Marshal.SizeOf(typeof(NativeMethods.OsVersionInfo));
                if (NativeMethods.RtlGetVersion(ref info) == 0)
                {
                    major = info.MajorVersion;
                    minor = info.MinorVersion;
                    productType = info.ProductType;
                }
            }
            catch
            {
            }
            return major > 0;
        }

        /// <summary>
        /// Lists the processes that hold path open, through the Restart Manager. False with error
        /// set when the query fails.
        /// </summary>
        public static bool FindFileLockers(string path, out List<Process> lockers, out string error)
        {
            lockers = new List<Process>();
            error = null;
            uint session;
            try
            {
                int result = NativeMethods.RmStartSession(out session, 0, new StringBuilder(Guid.NewGuid().ToString()));
                if (result != 0)
                {
                    error = "RmStartSession failed: " + result;
                    return false;
                }
            }
            catch (Exception ex)
            {
                error = ex.Message;
                return false;
            }
            try
            {
                int result = NativeMethods.RmRegisterResources(session, 1, new[] { path }, 0, null, 0, null);
                if (result != 0)
                {
                    error = "RmRegisterResources failed: " + result;
                    return false;
                }
                uint needed, count = 0, reasons = 0;
                NativeMethods.RmProcessInfo[] infos = null;
                // ERROR_MORE_DATA (234): the list grew between the two calls, so ask again.
                do
                {
                    result = NativeMethods.RmGetList(session, out needed, ref count, infos, ref reasons);
                    if (result == 234)
                    {
                        infos = new NativeMethods.RmProcessInfo[needed];
                        count = needed;
                    }
                } while (result == 234);
                if (result != 0)
                {
                    error = "RmGetList failed: " + result;
                    return false;
                }
                for (int i = 0; i < count && infos != null; i++)
                {
                    try
                    {
                        lockers.Add(Process.GetProcessById(infos[i].Process.dwProcessId));
                    }
                    catch (ArgumentException)
                    {
                        // The process has ended in the meantime.
                    }
                }
                return true;
            }
            catch (Exception ex)
            {
                error = ex.Message;
            }
            finally
            {
                NativeMethods.RmEndSession(session);
            }
            return false;
        }

        public static bool TryKillProcess(Process process, bool waitForExit)
        {
            string message;
            return TryKillProcess(process, out message, waitForExit);
        }

        /// <summary>
        /// Kills the process; with waitForExit, waits up to 5 seconds for it to end, so that its
        /// files are released before the caller goes on.
        /// </summary>
        public static bool TryKillProcess(Process process, out string message, bool waitForExit)
        {
            message = "";
            try
            {
                process.Kill();
                if (waitForExit && !process.WaitForExit(5000))
                {
                    message = "Process did not exit in time";
                    return false;
                }
                return true;
            }
            catch (Exception ex)
            {
                message = ex.Message;
            }
            return false;
        }

        /// <summary>
        /// Kills every process of this machine whose executable name is one of fileNames (with or
        /// without ".exe", any case). results gets the name, whether it ended and a detail text for
        /// each process found; the return value is their number.
        /// </summary>
        public static int KillProcessesByName(List<string> fileNames, out List<Tuple<string, bool, string>> results)
        {
            results = new List<Tuple<string, bool, string>>();
            var names = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            foreach (string fileName in fileNames)
                if (!StringExtensions.IsNullOrEmpty(fileName))
                    names.Add(Path.GetFileNameWithoutExtension(fileName));
            foreach (string name in names)
            {
                Process[] processes;
                try
                {
                    processes = Process.GetProcessesByName(name);
                }
                catch
                {
                    continue;
                }
                foreach (Process process in processes)
                {
                    string message;
                    bool killed = TryKillProcess(process, out message, true);
                    results.Add(new Tuple<string, bool, string>(name, killed, killed ? "" : message));
                }
            }
            return results.Count;
        }

        /// <summary>
        /// Resolves a ProgID to the executable (or DLL) registered for its CLSID.
        /// </summary>
        public class ComServerLocator
        {
            private readonly string progId;
            private readonly XmlLogWriter log;

            public string ExecutablePath;

            public ComServerLocator(string progId, XmlLogWriter log)
            {
                this.progId = progId;
                this.log = log;
            }

            /// <summary>
            /// CLSIDFromProgID first; when that fails, the ProgID's CLSID key is read and parsed.
            /// </summary>
            public bool TryGetClsid(ref Guid clsid)
            {
                if (StringExtensions.IsNullOrEmpty(progId))
                    return false;
                try
                {
                    int hr = NativeMethods.CLSIDFromProgID(progId, out clsid);
                    if (hr >= 0)
                        return true;
                    log?.Trace(string.Format("CLSIDFromProgID(\"{0}\") failed, HRESULT={1:X}", progId, hr));
                }
                catch (Exception ex)
                {
                    log?.Trace("CLSIDFromProgID failed: " + ex.Message);
                }
                string text = GetRegistryString(RegistryHive.ClassesRoot, progId + "\\CLSID", "", null, RegistryView.Default);
                Guid parsed;
                if (text != null && Guid.TryParse(text, out parsed))
                {
                    clsid = parsed;
                    return true;
                }
                log?.Trace("No CLSID for \"" + progId + "\"");
                return false;
            }

            /// <summary>
            /// Reads LocalServer32, LocalServer, then InprocServer32 of the CLSID, in the 64-bit
            /// registry view first and then the 32-bit one. Switches and quotes are dropped:
            /// "\"C:\A\app.exe\" /Automation" gives C:\A\app.exe.
            /// </summary>
            public bool ResolveExecutablePath()
            {
                Guid clsid = Guid.Empty;
                if (!TryGetClsid(ref clsid))
                    return false;
                string key = "CLSID\\" + clsid.ToString("B").ToUpperInvariant() + "\\";
                string path = null;
                foreach (RegistryView view in new[] { RegistryView.Registry64, RegistryView.Registry32 })
                {
                    foreach (string server in new[] { "LocalServer32", "LocalServer", "InprocServer32" })
                    {
                        path = GetRegistryString(RegistryHive.ClassesRoot, key + server, "", null, view);
                        if (!StringExtensions.IsNullOrEmpty(path)) break;
                    }
                    if (!StringExtensions.IsNullOrEmpty(path)) break;
                }
                if (StringExtensions.IsNullOrEmpty(path))
                {
                    log?.Trace("No server registered for " + key);
                    return false;
                }
                int slash = path.IndexOf('/');
                if (slash != -1)
                    path = path.Remove(slash);
                path = path.Trim().Trim('"');
                if (StringExtensions.IsNullOrEmpty(path))
                    return false;
                ExecutablePath = path;
                return true;
            }
        }
    }
}
