/*
 * Holds the path, description and relationship value of a file to attach, and copies them to and
 * from an INI section under optionally prefixed key names.
 */
using Utils;

namespace TaskProcessor.Communicator
{
    public class Tp_FileForAttachmentData : Tp_Base
    {
        public string filePath;
        public string fileDescription;
        public string AFRelationship;

        /// <summary>
        /// Every missing key reads back as an empty string, so after Get none of the three fields
        /// is null.
        /// </summary>
        public override void Get(IniFile ini, string section, string entryNamePrefix = "")
        {
            this.filePath           = ini.GetString(section, entryNamePrefix + "FilePath"          , ""      );
            this.fileDescription    = ini.GetString(section, entryNamePrefix + "FileDescription"   , ""      );
            this.AFRelationship     = ini.GetString(section, entryNamePrefix + "AFRelationship"    , ""      );
        }

        /// <summary>
        /// Writes the fields as they are, with the same key names Get reads.
        /// </summary>
        public override void Set(IniFile ini, string section, string entryNamePrefix = "")
        {
            ini.SetString(section, entryNamePrefix + "FilePath"         , filePath          );
            ini.SetString(section, entryNamePrefix + "FileDescription"  , fileDescription   );
            ini.SetString(section, entryNamePrefix + "AFRelationship"   , AFRelationship    );
        }

    }
}
