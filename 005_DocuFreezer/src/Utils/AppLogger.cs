using System;
using System.Collections.Generic;
using System.Text;
using Utils.Controls;
using Utils.Localization;

namespace Utils
{
    /// <summary>
    /// A program's own log: XML records (Logging.XmlLogWriter) in a file in the user's application
    /// data folder under the program's name, opened with a header that names the program, its
    /// version and comment. Its verbosity is the "Verbosity" entry of a settings section.
    /// </summary>
    public class AppLogger : XmlLogger
    {
        public string AppName;
        public string AppComment = "";
        public int VerMajor, VerMinor;

        public AppLogger(string appName)
        {
            AppName = appName;
            LogLocation = LogLocationKind.UserAppData;
            PathSuffix = appName;
            FilePrefix = appName + " ";
            Level = Verbosity.Normal;
        }

        public Verbosity VerbosityLevel
        {
            get { return Level; }
            set { Level = value; }
        }

        /// <summary>The file name to open; empty gives a new time-stamped name.</summary>
        public string Filename
        {
            get { return FileName; }
            set { FileName = value; }
        }

        /// <summary>
        /// Opens the log. On success filepath is the log file; on failure it is the path that was
        /// tried, followed by the reason.
        /// </summary>
        public bool OpenAppLog(out string filepath)
        {
            string details;
            if (Open(null, out details, out filepath))
            {
                filepath = FilePath;
                return true;
            }
            filepath = filepath + "\n\n" + details;
            return false;
        }

        /// <summary>Closes rec; null closes every open record, with code on the outermost.</summary>
        public void RestoreOutput(LogEntry rec, string code = null)
        {
            PopEntry(rec, code);
        }

        /// <summary>Writes the program header, then text (e.g. installed applications).</summary>
        public override void PrintHeader(string text = null, string length = null)
        {
            Info(string.Format("App: {0} Ver {1}.{2}, {3}\nOS: {4}\nLocal time: {5}\n{6}",
                AppName, VerMajor, VerMinor, AppComment, Environment.OSVersion,
                DateTime.Now.ToString(LogTimeFormat), text ?? ""));
        }

        public void LoadSetting(IniFile ini, string section)
        {
            int level = ini.GetInt(section, "Verbosity", (int)Verbosity.Normal, 0);
            Level = level < (int)Verbosity.Minimal || level > (int)Verbosity.Debug2 ? Verbosity.Normal : (Verbosity)level;
        }

        public void SaveSetting(IniFile ini, string section)
        {
            ini.SetInt(section, "Verbosity", (int)Level, 0);
        }

        /// <summary>The log's row of the settings editor, read from the given settings.</summary>
        public void Set_PIL(ref PropertyItemList items, ref IniFile from, string group, string section)
        {
            items.AddListBox(group, section, "Verbosity", T._("Log verbosity"),
                from.GetInt(section, "Verbosity", (int)Verbosity.Normal, 0), (int)Verbosity.Normal,
                new List<Tuple<string, int>>
                {
                    new Tuple<string, int>(T._("Minimal"), (int)Verbosity.Minimal),
                    new Tuple<string, int>(T._("Normal"), (int)Verbosity.Normal),
                    new Tuple<string, int>(T._("Verbose"), (int)Verbosity.Verbose),
                    new Tuple<string, int>(T._("Debug"), (int)Verbosity.Debug2),
                });
        }

        /// <summary>Writes the settings as a two-column table: display name, value.</summary>
        public void LogSettingsAs2ColumnTable(List<ItemBase> items, string title)
        {
            var text = new StringBuilder(title + ":\n");
            foreach (ItemBase item in items)
                text.Append(item.DisplayName).Append('\t').Append(item.DisplayValue).Append('\n');
            Info(text.ToString());
        }
    }
}
