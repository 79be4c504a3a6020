/*
 * Turns a command line into an ordered list of switches, each with the plain arguments that follow
 * it, and lets callers query, add and delete switches by name, ignoring case. ReadArgs splits a
 * single string using quote and backslash rules. Parse(ref) uses it when the arguments point to a
 * file holding the real command line, and TryPreParseMultiCommandLines uses it to read a file of
 * several command lines, one per line. Lookups return the first switch with a matching name.
 */
namespace Utils
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Text;

    /// <summary>
    /// One switch: its name without the leading prefix character, and the arguments that followed
    /// it, in order.
    /// </summary>
    public class CmdLineItem
    {
        public string name;
        public List<string> @params = new List<string>();
    }

    public class CmdLineWrapper
    {
        protected List<CmdLineItem> _switсhes = new List<CmdLineItem>();
        /// <summary>
        /// Character code of the en dash (U+2013), accepted as a switch prefix alongside '-' and
        /// '/'.
        /// </summary>
        const int LONG_DASH = 8211;

        public string ErrorDetails { get; set; }

        /// <summary>
        /// Applies only when the first argument is -cmdlines or /cmdlines followed by a file name.
        /// Blank lines and lines starting with ';' are skipped, and each other line is split into
        /// its own command line. An exception, or a file with no usable lines, yields false.
        /// </summary>
        public static bool TryPreParseMultiCommandLines(string[] args, out List<List<string>> cmdlines) {
            cmdlines = null;

            try {
                if (args.Length >= 2) {
                    if (args[0].Equals("-cmdlines", StringComparison.InvariantCultureIgnoreCase) || args[0].Equals("/cmdlines", StringComparison.InvariantCultureIgnoreCase)) {
                        var File = LongFile.ReadUtf8Lines(args[1]);
                        foreach (var line in File) {
                            if (string.IsNullOrWhiteSpace(line) || line[0] == ';') {
                                continue;
                            }
                            if (cmdlines == null) {
                                cmdlines = new List<List<string>>();
                            }
                            cmdlines.Add(ReadArgs(line).ToList());
                        }
                        return !cmdlines.IsNullOrEmpty();
                    }
                }
            } catch {
            }

            return false;
        }
        /// <summary>
        /// For -cmdline or /cmdline plus a file name, the file's lines are joined and split, and
        /// args is replaced by the result, so any arguments after the file name are dropped. A read
        /// failure stores the exception text in ErrorDetails.
        /// </summary>
        public virtual RC Parse(ref string[] args) {
            if (args.Length >= 2) {
                if (args[0].Equals("-cmdline", StringComparison.InvariantCultureIgnoreCase) || args[0].Equals("/cmdline", StringComparison.InvariantCultureIgnoreCase)) {
                    try {
                        args = ReadArgs(string.Join("\n", LongFile.ReadUtf8Lines(args[1])));
                    } catch (Exception exc) {
                        ErrorDetails = exc.ToString();
                        return RC.InvalidParameter;
                    }
                }
            }
            return Parse(args);
        }

        /// <summary>
        /// Example: -in a.png b.png /v gives switch "in" with two arguments and switch "v" with
        /// none. An argument in switch position that is shorter than two characters or lacks a
        /// prefix stops parsing with InvalidParameter, keeping the switches added so far. Repeated
        /// names are stored as separate entries.
        /// </summary>
        public virtual RC Parse(string[] args) {
            ErrorDetails = "";

            for (var i = 0; i < args.Length; ++i) {
                var strParam = args[i];
                if (strParam.Length < 2 || (strParam[0] != '-' && strParam[0] != '/' && strParam[0] != LONG_DASH)) {
                    ErrorDetails = "Invalid command line parameter: \"" + strParam + "\"";
                    return RC.InvalidParameter;
                }
                var newItem = new CmdLineItem { name = strParam.Substring(1) };
                _switсhes.Add(newItem);
                // Consumes arguments up to the next one that starts with a prefix, advancing i so
                // the outer loop resumes there; empty strings count as arguments.
                for (var j = i + 1; j < args.Length; ++j) {
                    strParam = args[j];
                    if (strParam.Length > 0 && (strParam[0] == '-' || strParam[0] == '/' || strParam[0] == LONG_DASH)) {
                        break;
                    }
                    newItem.@params.Add(strParam);
                    ++i;
                }
            }
            return RC.Ok;
        }

        void Clear() {
            _switсhes.Clear();
        }

        bool IsEmpty() {
            return _switсhes.IsNullOrEmpty();
        }
        /// <summary>
        /// Appends the value to the first switch with that name, creating the switch when it is
        /// absent.
        /// </summary>
        public void AddSwitch(string name, string value) {
            var item = GetSwitch(name);
            if (item == null) {
                item = new CmdLineItem { name = name };
                _switсhes.Add(item);
            }
            item.@params.Add(value);
        }

        public bool HasSwitch(string str) {
            return GetSwitch(str) != null;
        }

        public CmdLineItem GetSwitch(string name) {
            return _switсhes.Find(x => x.name.Equals(name, StringComparison.InvariantCultureIgnoreCase));
        }

        /// <summary>
        /// Returns def when the switch is missing or index falls outside its argument list.
        /// </summary>
        public string GetParams(string name, int index, string def) {
            var item = GetSwitch(name);
            return (item != null && index >= 0 && index < item.@params.Count)
                   ? item.@params[index]
                   : def;
        }

        public int GetParamsCount(string name) {
            var @switch = GetSwitch(name);
            return @switch == null ? 0 : @switch.@params.Count;
        }

        /// <summary>
        /// Matches by name only, so it removes the first switch with item's name, which need not be
        /// item itself.
        /// </summary>
        public RC DeleteSwitch(CmdLineItem item) {
            var i = _switсhes.FindIndex(x => x.name.Equals(item.name, StringComparison.InvariantCultureIgnoreCase));
            if (i == -1) {
                return RC.ItemNotFound;
            }
            _switсhes.RemoveAt(i);
            return RC.Ok;
        }

        public RC DeleteSwitch(string name) {
            var i = _switсhes.FindIndex(x => x.name.Equals(name, StringComparison.InvariantCultureIgnoreCase));
            if (i == -1) {
                return RC.ItemNotFound;
            }
            _switсhes.RemoveAt(i);
            return RC.Ok;
        }

        /// <summary>
        /// Removes only the first argument equal to param, ignoring case.
        /// </summary>
        public RC DeleteSwitchParam(string name, string param) {
            var i = _switсhes.FindIndex(x => x.name.Equals(name, StringComparison.InvariantCultureIgnoreCase));
            if (i == -1) {
                return RC.ItemNotFound;
            }
            var item = _switсhes[i];
            for (var j = 0; j < item.@params.Count; j++) {
                if (item.@params[j].Equals(param, StringComparison.InvariantCultureIgnoreCase)) {
                    item.@params.RemoveAt(j);
                    return RC.Ok;
                }
            }
            return RC.ItemNotFound;
        }

        public List<CmdLineItem> Switches {
            get {
                return _switсhes;
            }
        }

        /// <summary>
        /// Whitespace outside quotes separates arguments; quotes toggle quoting and are dropped. A
        /// backslash makes a following quote literal but is kept before any other character.
        /// Example: x "" y gives x, an empty argument and y, because _quotedStart records that a
        /// quote pair was seen; "a""b" gives a"b.
        /// </summary>
        public static string[] ReadArgs(string argsString) {
            var list = new List<string>();
            var sb = new StringBuilder();
            bool _escaped = false, _quoted = false, _quotedStart = false;
            char prevChar = '\0';

            for (var i = 0; i < argsString.Length; i++) {
                var c = argsString[i];

                if (c == '\\' && !_escaped) {
                    _escaped = true;
                } else if (c == '"' && !_escaped) {
                    _quoted = !_quoted;
                    _quotedStart = true;
                    // A quote that reopens right after a closing quote is the doubled form and
                    // adds one literal quote.
                    if (_quoted && prevChar == '"') {
                        sb.Append(c);
                    }
                } else if (c == '"' && _escaped) {
                    sb.Append(c);
                    _escaped = false;
                } else if (Char.IsWhiteSpace(c) && !_quoted) {
                    if (_escaped) {
                        sb.Append('\\');
                        _escaped = false;
                    }

                    // Runs of whitespace produce no empty arguments, yet "" still yields one.
                    if ((sb.Length > 0) || _quotedStart) {
                        list.Add(sb.ToString());
                    }

                    sb.Clear();
                    _quotedStart = false;
                } else {
                    if (_escaped) {
                        sb.Append('\\');
                        _escaped = false;
                    }

                    sb.Append(c);
                }

                prevChar = c;
            }

            if ((sb.Length > 0) || _quotedStart) {
                list.Add(sb.ToString());
            }

            return list.ToArray();
        }
    }
}
