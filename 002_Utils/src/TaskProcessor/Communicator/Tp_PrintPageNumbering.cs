/*
 * Keeps three page-numbering settings as indexed values of one INI entry: index 0 is the start
 * number, 1 the total pages and 2 whether copies count. FromIni creates an instance and fills it
 * through Get, and Set writes the same three indices back.
 */
using Utils;

namespace TaskProcessor.Communicator
{
    public class Tp_PrintPageNumbering : Tp_Base
    {
        public int  startNumber         = 1;
        public int  totalPages          = -1;
        public bool considerCopies      = true;

        /// <summary>
        /// Public field, so the key name can be changed on an instance before Get or Set; both join
        /// it to entryNamePrefix.
        /// </summary>
        public string entryName         = "PrintPageNumbering";

        public static Tp_PrintPageNumbering FromIni(IniFile ini, string section, string entryNamePrefix = "")
        {
            Tp_PrintPageNumbering instance = new Tp_PrintPageNumbering();
            instance.Get(ini, section, entryNamePrefix);
            return instance;
        }

        public override void Get(IniFile ini, string section, string entryNamePrefix = "")
        {
            // Missing values fall back to 1, -1 and true, the same as the field initialisers, so a
            // fresh object and one read from an empty section match.
            this.startNumber    = ini.GetInt(section,  entryNamePrefix + entryName, 1);
            this.totalPages     = ini.GetInt(section,  entryNamePrefix + entryName, -1, 1);
#pragma warning disable CS0618 // Type or member is obsolete
            this.considerCopies = ini.GetBool(section, entryNamePrefix + entryName, true, 2);
#pragma warning restore CS0618 // Type or member is obsolete
        }

        public override void Set(IniFile ini, string section, string entryNamePrefix = "")
        {
            ini.SetInt(section, entryNamePrefix + entryName,    startNumber);
            ini.SetInt(section, entryNamePrefix + entryName,    totalPages      , 1);
            ini.SetBool(section, entryNamePrefix + entryName,    considerCopies  , 2);
        }
    }
}
