/*
 * Declares named, typed options for an operation and fills them from a script item's "name:value"
 * arguments. A subclass registers options with the Add helpers; each becomes an OperationParam
 * whose Get tries to claim one argument. FromScriptItem offers every argument to the options in
 * turn and collects unclaimed ones as warnings. Typed getters then read the results, turning a
 * missing name or a mismatched type into a CmdLineParameterException. GetUsage builds help text
 * from the option descriptions.
 */
namespace Utils {
    using System;
    using System.Collections.Generic;
    using System.Globalization;
    using System.Linq;
    using System.Text;

    /// <summary>
    /// Holds an option's current value and its default. For choice options it also holds the
    /// allowed words and the numbers they map to.
    /// </summary>
    public class OperationParam {
        public bool silent;
        public List<Tuple<string, int>> choice;
        public object value;
        public object defValue;
        public string descr;

        public OperationParam(object value, object defValue, string descr) {
            this.value = value;
            this.defValue = defValue;
            this.descr = descr;
        }

        /// <summary>
        /// Returns true when the argument belongs to this option, even if the value then fails to
        /// parse and the default is kept. A bare name such as "verbose" stores boolean true
        /// whatever the option's type. A form like "size:12" has its prefix and any surrounding
        /// quotes stripped before conversion.
        /// </summary>
        public bool Get(string name, string from) {
            if (name.Equals(from, StringComparison.InvariantCultureIgnoreCase)) {
                value = true;
                return true;
            }
            name += ":";
            if (!from.StartsWith(name, StringComparison.InvariantCultureIgnoreCase)) {
                return false;
            }
            from = from.Substring(name.Length);
            if (from.StartsWith("\"") && from.EndsWith("\"")) {
                from = from.Substring(1, from.Length - 2);
            }

            // With a choice list, unknown words fall back to the default. Boolean options map a
            // nonzero number to true, so "flag:yes" gives true and "flag:1" gives the default.
            if (choice != null) {
                var item = choice.Find(x => x.Item1.Equals(from, StringComparison.InvariantCultureIgnoreCase));
                if (defValue.GetType() == typeof(bool)) {
                    value = item == null ? defValue : item.Item2 != 0;
                } else {
                    value = item?.Item2 ?? defValue;
                }
                return true;
            }

            // List options are tested first, through value, because their defValue is null and
            // calling GetType on it would throw.
            if (value.GetType() == typeof(List<string>)) {
                ((List<string>)value).Add(from);

            } else if (value.GetType() == typeof(List<int>)) {
                int i;
                if (int.TryParse(from, out i)) {
                    ((List<int>)value).Add(i);
                }
            } else if (defValue.GetType() == typeof(string)) {
                value = from;
            } else if (defValue.GetType() == typeof(int)) {
                int i;
                value = int.TryParse(from, out i) ? i : defValue;
            } else if (defValue.GetType() == typeof(bool)) {
                int i;
                value = int.TryParse(from, out i) ? i != 0 : defValue;
            } else if (defValue.GetType() == typeof(decimal)) {
                decimal f;
                value = decimal.TryParse(from.Replace(',', '.'), NumberStyles.Any, CultureInfo.InvariantCulture, out f) ? f : defValue;
            }
            return true;
        }
    }

    public abstract class Scriptable {
        protected Dictionary<string, OperationParam> paramsDict = new Dictionary<string, OperationParam>();

        public abstract string Name { get; protected set; }

        /// <summary>
        /// With hasGroupName, the first argument must equal Name, ignoring case, or the item is
        /// rejected and nothing is set; on a match that argument is then skipped. Returns true even
        /// when some arguments were not recognised.
        /// </summary>
        public bool FromScriptItem(ScriptItem scriptItem, bool hasGroupName = true, StringBuilder warning = null) {
            if (hasGroupName && !scriptItem.GetGroupName().Equals(Name, StringComparison.InvariantCultureIgnoreCase)) {
                return false;
            }

            var bBegin = hasGroupName ? 1 : 0;
            string warnMessage = null;
            for (var i = bBegin; i < scriptItem.@params.Count; i++) {
                var current = scriptItem.@params[i];
                // Any stops at the first option that claims the argument, so one argument never
                // sets two options.
                var hasItem = paramsDict.Any(x => x.Value.Get(x.Key, current));

                // Example: unknown "foo" and "bar" in switch "resize" produce a tab followed by In
                // switch "resize": "foo", "bar".
                if (!hasItem && warning != null) {
                    if (warnMessage == null) {
                        warnMessage = string.Format("\tIn switch \"{0}\": ", Name);
                        warnMessage += string.Format("\"{0}\"", current);
                    } else {
                        warnMessage += string.Format(", \"{0}\"", current);
                    }
                }
            }

            // Each call appends at most one line to warning, separated from earlier text by a
            // newline.
            if (warnMessage != null && warning != null) {
                if (warning.Length != 0) {
                    warning.Append("\n");
                }
                warning.Append(warnMessage);
            }

            return true;
        }

        /// <summary>
        /// Options marked silent are left out. A description ending with the ~! marker gets a
        /// period before its newline.
        /// </summary>
        public string GetUsage() {
            var buff = "";
            foreach (var pair in paramsDict) {
                if (pair.Value.silent) {
                    continue;
                }

                buff += "\t" + pair.Key + ": " + pair.Value.descr;

                if (pair.Value.descr.EndsWith("~!")) {
                    buff += ".\n";
                } else {
                    buff += "\n";
                }
            }
            return buff;
        }

        /// <summary>
        /// Wraps the answer matching cond in the ~? and ~! markers that AddChoice also uses to flag
        /// the selected value.
        /// </summary>
        public static string FormattedBool_NoYes(bool cond) {
            return cond ? "no, ~?yes~!" : "~?no~!, yes";
        }

        /// <summary>
        /// Yes maps to 1 and no to 0, so only those words, or the bare name for true, change the
        /// value.
        /// </summary>
        public void AddBool(string name, bool def, string descr) {
            var lst = new List<Tuple<string, int>>() {
                new Tuple<string, int>("yes", 1),
                new Tuple<string, int>("no", 0),
            };
            // A duplicate name throws from Dictionary.Add, as it does in every Add helper.
            paramsDict.Add(name, new OperationParam(def, def, descr) { choice = lst });
        }

        public void AddString(string name, string def, string descr) {
            paramsDict.Add(name, new OperationParam(def, def, descr));
        }

        public void AddStrings(string name, string descr) {
            paramsDict.Add(name, new OperationParam(new List<string>(), null, descr));
        }

        public void AddInt(string name, int def, string descr) {
            paramsDict.Add(name, new OperationParam(def, def, descr));
        }

        public void AddInts(string name, string descr) {
            paramsDict.Add(name, new OperationParam(new List<int>(), null, descr));
        }

        public void AddFloat(string name, decimal def, string descr) {
            paramsDict.Add(name, new OperationParam(def, def, descr));
        }

        /// <summary>
        /// For an int default, the option written in descr as ~[word]~ whose number equals def is
        /// rewritten as ~?word~!, and the brackets around the others are removed. Example: ~[fast]~
        /// ~[slow]~ with slow mapped to def 1 becomes fast ~?slow~!.
        /// </summary>
        public void AddChoice(string name, List<Tuple<string, int>> lst, object def, string descr) {
            if (def.GetType() == typeof(int)) {
                var i = lst.Find(x => x.Item2 == (int)def);
                if (i != null) {
                    descr = descr.Replace("~[" + i.Item1 + "]~", "~?" + i.Item1 + "~!").Replace("~[", "").Replace("]~", "");
                }
            }
            paramsDict.Add(name, new OperationParam(def, def, descr) { choice = lst });
        }

        /// <summary>
        /// A missing name throws KeyNotFoundException and a wrong type throws InvalidCastException;
        /// both become CmdLineParameterException here, as in the other getters.
        /// </summary>
        public string GetString(string name) {
            try {
                return (string)paramsDict[name].value;
            } catch {
                throw new CmdLineParameterException("Syntax error in parameter \"" + name + "\"");
            }
        }

        public List<string> GetStrings(string name) {
            try {
                return (List<string>)paramsDict[name].value;
            } catch {
                throw new CmdLineParameterException("Syntax error in parameter \"" + name + "\"");
            }
        }

        public bool GetBool(string name) {
            try {
                return (bool)paramsDict[name].value;
            } catch {
                throw new CmdLineParameterException("Syntax error in parameter \"" + name + "\"");
            }
        }

        public int GetInt(string name) {
            try {
                return (int)paramsDict[name].value;
            } catch {
                throw new CmdLineParameterException("Syntax error in parameter \"" + name + "\"");
            }
        }

        public List<int> GetInts(string name) {
            try {
                return (List<int>)paramsDict[name].value;
            } catch {
                throw new CmdLineParameterException("Syntax error in parameter \"" + name + "\"");
            }
        }

        public decimal GetFloat(string name) {
            try {
                return (decimal)paramsDict[name].value;
            } catch {
                throw new CmdLineParameterException("Syntax error in parameter \"" + name + "\"");
            }
        }

        public bool IsParamsEmpty() {
            return paramsDict.IsNullOrEmpty();
        }

        public void Clear() {
            paramsDict.Clear();
        }
    }
}
