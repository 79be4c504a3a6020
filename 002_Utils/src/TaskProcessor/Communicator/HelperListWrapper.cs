/*
 * Converts between an INI section and a map from file type to an ordered list of helper
 * identifiers. Each file type is one key, named prefix plus the type's name, that holds indexed
 * values. Get resolves each key's suffix through FilesInfo and collects the recognised helpers,
 * and Set writes each list back with the list position as the value index, which is the order Get
 * reads them in.
 */
using System.Collections.Generic;

using Utils;

namespace TaskProcessor.Communicator
{
    public static class HelperListWrapper
    {
        /// <summary>
        /// Returns true only when at least one file type yielded a helper; otherwise helperList
        /// stays null rather than becoming an empty dictionary.
        /// </summary>
        public static bool Get(in IniFile from, string section, string prefix, FilesInfo fileInfo, out Dictionary<FileType, List<HelperId>> helperList)
        {
            helperList = null;

            // example:
            // "FileType", which is "Photoshop" or "Illustrator" or "InDesign"
            // HelperList_Photoshop
            //                   "enabled[0]"
            //                   "enabled[1]"
            //                   "disabled[0]"

            var entryNames = from.GetKeyNames(section, prefix);

            if(entryNames != null)
            {
                foreach(string entyName in entryNames)
                {
                    // A key equal to the bare prefix carries no file type name and is skipped.
                    if (entyName.Length > prefix.Length)
                    {
                        string fileTypeStr = entyName.Substring(prefix.Length);
                        FileType fileType;
                        // With prefix "HelperList_", the key "HelperList_Photoshop" is tested as
                        // "A.Photoshop"; keys whose suffix GetFileType does not accept with RC.Ok
                        // are ignored.
                        if(fileInfo.GetFileType("A." + fileTypeStr, out fileType, false) == RC.Ok)
                        {
                            List<HelperId> helpers = new List<HelperId>();
                            // Reads index 0, 1, 2 and so on, and stops at the first missing or
                            // empty value, so values after a gap in the indices are never seen.
                            for(int i = 0; ; i++)
                            {
                                string s = from.GetString(section, entyName, null, i);
                                if (s.IsNullOrEmpty())
                                {
                                    break;
                                }

                                // Unrecognised names map to Unknown and are dropped without ending
                                // the scan.
                                HelperId helperId = s.ToEnumOrDefault<HelperId>(HelperId.Unknown);
                                if (helperId != HelperId.Unknown)
                                {
                                    helpers.Add(helperId);
                                }
                            }

                            if(helpers.IsEmpty() == false)
                            {
                                if(helperList == null)
                                {
                                    helperList = new Dictionary<FileType, List<HelperId>>();
                                }

                                // Two keys resolving to the same file type get their lists
                                // appended in key order.
                                if (helperList.ContainsKey(fileType))
                                {
                                    helperList[fileType].AddRange(helpers);
                                }
                                else
                                {
                                    helperList[fileType] = helpers;
                                }
                            }
                        }
                    }
                }
            }

            return (helperList.IsNullOrEmpty() == false);
        }

        /// <summary>
        /// Writes only; entries already in the section are not removed first.
        /// </summary>
        public static void Set(IniFile to, string section, string prefix, Dictionary<FileType, List<HelperId>> helperList)
        {
            if (helperList.IsNullOrEmpty())
            {
                return;
            }

            foreach(var kv in helperList)
            {
                for(int i = 0; i < kv.Value.Count; i++)
                {
                    to.SetString(section, prefix + kv.Key.ToString(), kv.Value[i].ToString(), i);
                }
            }
        }
    }
}
