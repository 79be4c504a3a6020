/*
 * Loads a GNU gettext binary catalog (.mo) into an in-memory dictionary keyed by original text and
 * context, and answers lookups from it. ImportFrom_MO finds the file, detects its byte order from
 * the magic number, and walks the original and translation tables in parallel. ReadMOString
 * follows each table entry to its string. GetString returns the translation, or the text itself
 * when none was loaded. Each import replaces the previous content.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;


namespace Utils.Localization
{
    public class Localization
    {
        // Header structure
        struct MOHeader
        {
            /// <summary>
            /// Magic number; its byte order tells whether the other fields must be byte-swapped.
            /// </summary>
            public uint sign;
            public uint fileFormatRevision;
            public uint numberOfStrings;                        // Number of strings in dictionary
            public uint offsetOfTableWithOriginalStrings;       // Offset of table with original strings
            public uint offsetOfTableWithTranslationStrings;    // Offset of table with translation strings
            public uint sizeOfHashingTable;                     // Size of hashing table
            public uint offsetOfHashingTable;                   // Offset of hashing table
        };

        /// <summary>
        /// Passed to every ReadMOString call, so the open stream and the swap flag travel together.
        /// </summary>
        struct MOReadState
        {
            public FileStream fs;
            public bool needSwab;
        }

        /// <summary>
        /// Translations keyed by (original text, context), with an empty string meaning no context.
        /// </summary>
        private Dictionary<Tuple<String, String>, String> tr = new Dictionary<Tuple<string, string>, string>();

        /// <summary>
        /// Reads one table entry at off, a 32-bit length followed by a 32-bit file offset, then
        /// reads that many bytes from the offset. It fails on a seek or read error, a zero length
        /// or an empty result.
        /// </summary>
        private static bool ReadMOString(long off, out string result, ref MOReadState a)
        {
            result = "";
            uint len = 0, ofs = 0;
            if (a.fs.TrySeek(off) &&
                (a.fs.TryReadUInt32(ref len) && a.fs.TryReadUInt32(ref ofs)) &&
                (len > 0))
            {
                if (a.needSwab)
                {
                    len = len.ReverseBytes32();
                    ofs = ofs.ReverseBytes32();
                }
                if (a.fs.TrySeek(ofs))
                {
                    result = a.fs.ReadString((int)len);
                    return !result.IsNullOrEmpty();
                }
            }
            return false;
        }

        /// <summary>
        /// Returns true when the header is valid and the tables were walked, even if some entries
        /// were skipped. Any exception gives false, and tr may then hold the entries read before
        /// it.
        /// </summary>
        public bool ImportFrom_MO(string filepath)
        {
            MOReadState state;
            state.fs = null;
            state.needSwab = false;
            try
            {
                tr.Clear();
                // A missing path whose stem has two characters, e.g. de.mo, falls back to the
                // first de_*.mo in the same directory, such as de_DE.mo; otherwise the import
                // fails.
                if (!FSExtensions.FileExists(filepath))
                {
                    string name = LongPath.GetFileStem(filepath);
                    if (name.Length == 2)
                    {
                        string[] lst = LongDirectory.GetFiles(LongPath.GetParentDirectory(filepath), name + "_*.mo");
                        if (!lst.IsNullOrEmpty())
                        {
                            filepath = lst[0];
                        }
                        else
                            return false;
                    }
                    else
                        return false;
                }

                state.fs = File.Open(filepath, FileMode.Open, FileAccess.Read);

                MOHeader hdr = state.fs.ReadStruct<MOHeader>(); 

                if (hdr.sign != 0x950412deU && hdr.sign != 0xde120495U)
                    return false;
                
                // Swapping is needed when the file's byte order differs from the machine's. On a
                // little-endian machine, reading 0x950412de means the values are usable as read,
                // while reading the reversed value means the file is big-endian.
                state.needSwab = !(BitConverter.IsLittleEndian == (hdr.sign == 0x950412deU));

                if (state.needSwab)
                {
                    hdr.numberOfStrings = hdr.numberOfStrings.ReverseBytes32();
                    hdr.offsetOfTableWithOriginalStrings = hdr.offsetOfTableWithOriginalStrings.ReverseBytes32();
                    hdr.offsetOfTableWithTranslationStrings = hdr.offsetOfTableWithTranslationStrings.ReverseBytes32();
                    hdr.sizeOfHashingTable = hdr.sizeOfHashingTable.ReverseBytes32();
                    hdr.offsetOfHashingTable = hdr.offsetOfHashingTable.ReverseBytes32();
                }

                // Entry i of each table is 8 bytes, so its descriptor lies at the table offset
                // plus 8*i; e.g. entry 3 of a table at offset 28 sits at 52.
                for (int i = 0; i < hdr.numberOfStrings; i++)
                {
                    long ofsa = hdr.offsetOfTableWithOriginalStrings + i * 4 * 2, ofsb = hdr.offsetOfTableWithTranslationStrings + i * 4 * 2;
                     
                    string origText, transText;
                    // An entry is stored only if both strings read. Since empty strings fail, the
                    // entry with an empty original, which in MO files holds the catalog metadata,
                    // is never stored.
                    if (
                        ReadMOString(ofsa, out origText, ref state) &&
                        ReadMOString(ofsb, out transText, ref state))
                    {
                        string context;
                        // Gettext joins a context and its original text with U+0004; without that
                        // separator the context is empty. A later duplicate of the same pair
                        // overwrites the earlier one.
                        var sl = origText.Split('\u0004').ToList<string>();
                        if (sl.Count > 1)
                        {
                            context = sl[0];
                            origText = sl[1];
                        }
                        else
                            context = "";
                        tr[new Tuple<string, string>(origText, context)] = transText;
                    }

                }       

                return true;
            }
            catch
            {
            }
            finally
            {
                // Closes the file whether the import succeeded, returned early or threw.
                state.fs?.Close();
            }

            return false;
        }

        /// <summary>
        /// Lookup needs the exact text and context; an unknown pair returns text unchanged, so
        /// untranslated strings still display.
        /// </summary>
        public string GetString(string text, string context)
        {
            string result;
            if (!tr.TryGetValue(new Tuple<string, string>(text, context), out result))
            {
                return text;
            }
            return result;
        }
    }
}
