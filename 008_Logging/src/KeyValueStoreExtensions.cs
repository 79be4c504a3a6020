/*
 * Extensions on IniFile that store a string-to-int map under one section key as a flat indexed
 * list, plus null-tolerant helpers for emptiness and clearing. Each even index holds a name and
 * the next odd index holds its value. For example, entries a=5 and b=7 are written as index 0 "a",
 * 1 5, 2 "b", 3 7.
 */
using System;
using System.Collections.Generic;
using System.Text;

namespace Logging
{
    public static class KeyValueStoreExtensions
    {
        public static bool IsEmptyOrNull(this IniFile file)
        {
            // As an extension method it can be called on a null reference, which counts as empty.
            return ((file == null) || file.IsEmpty());
        }

        public static IniFile ClearOrCreate(this IniFile file)
        {
            // A null file gets a new instance, so callers must keep the returned reference.
            if (file == null)
                file = new IniFile();
            else
                file.ClearSections();
            return file;
        }

        public static Dictionary<string, int> ReadDictionary(this IniFile file, string section, string key, Dictionary<string, int> target)
        {
            // A supplied dictionary is cleared and refilled rather than replaced.
            Dictionary<string, int> result = target ?? new Dictionary<string, int>();
            result.Clear();

            // Nothing is read unless HasValue, asked with index -1, reports a value for the key.
            if (file.HasValue(section, key, -1))
            {
                int index = 0;
                while (true)
                {
                    string name = file.GetString(section, key, null, index);
                    int value = file.GetInt(section, key, -1, (index + 1));
                    // Reading stops at the first index with no name. A missing value reads as -1,
                    // and a repeated name keeps its last value.
                    if (name == null)
                        break;
                    result[name] = value;
                    index += 2;
                }
            }

            return result;
        }

        public static void WriteDictionary(this IniFile file, string section, string key, Dictionary<string, int> values)
        {
            // A null or empty dictionary writes nothing, leaving any values already under the key
            // in place.
            if (!CollectionExtensions.IsNullOrEmpty(values))
            {
                int index = 0;
                // Pairs are written in the dictionary's enumeration order.
                foreach (KeyValuePair<string, int> pair in values)
                {
                    file.SetString(section, key, pair.Key, index);
                    file.SetInt(section, key, pair.Value, (index + 1), null);
                    index += 2;
                }
            }
        }

        public static List<Tuple<string, int>> ReadTupleList(this IniFile file, string section, string key)
        {
            List<Tuple<string, int>> result = new List<Tuple<string, int>>();

            if (file.HasValue(section, key, -1))
            {
                int index = 0;
                while (true)
                {
                    string name = file.GetString(section, key, null, index);
                    int value = file.GetInt(section, key, -1, (index + 1));
                    if (name == null)
                        break;
                    // Unlike ReadDictionary, this keeps duplicates and the stored order.
                    result.Add(new Tuple<string, int>(name, value));
                    index += 2;
                }
            }

            return result;
        }
    }
}
