/*
 * Reads and writes INI-style text kept as named sections of named keys, where each key holds a
 * list of typed values: string, integer, decimal, boolean or a byte block. Loading goes from a
 * file or string to a stream and then to Parse, which splits each key line with IniKey.ParseValues
 * and NextToken and types each token with IniValue.Parse. Saving walks the same dictionaries back
 * out through the IniKey and IniValue ToString methods, so the text they write is the form the
 * parser reads. Getters find values through FindValue and setters go through GetOrCreateValue,
 * which creates the section, key and value slot on demand. The shared state is the sections
 * dictionary plus the Encoding used for both reading and writing, and loading adds to existing
 * sections rather than clearing them.
 */
using System;
using System.Text;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Globalization;

namespace Logging {
// [2017.04.09] An INI like file. Each block starts with [<section>], afterward a key=value pair for each line.
public class IniFile {
const char NewlineMarker = '\uE00A'; // Private use area characters stand in for line breaks and quotes inside strings.
const char CarriageReturnMarker = '\uE00D';
const char QuoteMarker = '\uE022';
/// <summary>
/// Holds the exception text of the last failed load; each load method sets it back to null first,
/// so it is null after a successful load.
/// </summary>
public string LoadError = null;
public string SaveError = null;
/// <summary>
/// Used by both the StreamReader in LoadFromStream and the StreamWriter in SaveToStream, so a file
/// must be read with the encoding it was saved with; the default is Encoding.Unicode.
/// </summary>
public System.Text.Encoding Encoding { get { return encoding; } set { encoding = value; } }

System.Text.Encoding encoding = System.Text.Encoding.Unicode;
Dictionary<string, IniSection> sections = new Dictionary<string,IniSection>();

public bool IsEmpty() { return CollectionExtensions.IsNullOrEmpty(sections); }
public int SectionCount() { return sections.Count; }
public void ClearSections() { sections.Clear(); }

public bool LoadFromFile(string path) {
	LoadError = null;
	try {
		using(FileStream stream = new FileStream(path, FileMode.Open, FileAccess.Read)) {
			return LoadFromStream(stream);
		}
	} catch(Exception ex) { LoadError = ex.ToString(); }
	return false;
}

public bool LoadFromResource(string text) {
	using(var stream = StringExtensions.ToStream(text, null)) {
		return LoadFromStream(stream);
	}
}

public bool LoadFromStream(Stream stream) {
	LoadError = null;
	try {
		using(TextReader reader = new StreamReader(stream, Encoding)) {
			return Parse(reader);
		}
	} catch(Exception ex) { LoadError = ex.ToString(); }
	return false;
}

/// <summary>
/// Unknown marks a token that matched no form; ParseValues drops such values, so they never reach a
/// key from parsed text.
/// </summary>
public enum IniValueType { String = 0, Integer = 1, Decimal = 2, Bytes = 3, Boolean = 4, Unknown = -1 }

/// <summary>
/// Type decides how Value is read and written back, and Format is only used when writing an
/// Integer.
/// </summary>
public class IniValue { // Value
	public IniValueType Type;
	public string Format; // display format
	public object Value;

	public IniValue(string text) { Parse(text); }
	/// <summary>
	/// Bytes are copied into a new array and strings keep their own (immutable) text; every other
	/// type is copied by writing it out and parsing it back, so it gets a fresh value of the same type.
	/// </summary>
	public IniValue(IniValue other) {
		if(other.Type == IniValueType.Bytes) {
			var bytes = other.Value as byte[];
			if(bytes != null) {
				this.Type = IniValueType.Bytes;
				this.Format = null;
				this.Value = bytes.ToArray();
			}
		} else if(other.Type == IniValueType.String) {
			this.Type = IniValueType.String;
			this.Format = other.Format;
			this.Value = other.Value;
		} else {
			Parse(other.ToString());
		}
	}

	/// <summary>
	/// The checks run in order, and the order matters: "0x" is tested before the digit check
	/// because '0' is a digit, and "true"/"false" come before the 'f' prefix so "false" is not read
	/// as a prefixed decimal. Text must have at least one character.
	/// </summary>
	public void Parse(string text) {
		var c = text[0];
		if(text.StartsWith("\"") && text.EndsWith("\"")) {
			Type = IniValueType.String;
			// Only the outer quotes are stripped here; NextToken has already turned the marker
			// characters back into quotes and line breaks.
			Value = text.Substring(1, text.Length - 2);
		} else if(text.Length>2 && c=='0' && (text[1]=='x' || text[1]=='X')) { // hex integer
			Type = IniValueType.Integer;
			long lVal;
			Value = Int64.TryParse(text.Remove(0,2),NumberStyles.HexNumber,CultureInfo.InvariantCulture,out lVal) ? lVal : 0;
			// A value whose unsigned form is above 0xFFFFFFFF gets 16 hex digits, any other value
			// gets 8. For example, "0xFF" parses to 255 with format X8 and is written back as
			// "0x000000FF"; a negative value, cast to ulong, always gets 16 digits.
			Format = ((ulong) (long)Value > UInt32.MaxValue) ? "{0:X16}" : "{0:X8}";
		} else if(c=='-' || Char.IsDigit(c)) { // number
			// A dot makes the number a decimal; "-" alone fails to parse and becomes integer 0.
			if(text.Contains(".")) {
				Type = IniValueType.Decimal;
				decimal dVal;
				Value = Decimal.TryParse(text, NumberStyles.Any, CultureInfo.InvariantCulture, out dVal) ? dVal : Decimal.Zero;
			} else {
				Type = IniValueType.Integer;
				long lVal;
				Value = Int64.TryParse(text, out lVal) ? lVal : 0;
			}
		} else if(text.Equals("true",StringComparison.InvariantCultureIgnoreCase)) {
			Type = IniValueType.Boolean;
			Value = true;
		} else if(text.Equals("false",StringComparison.InvariantCultureIgnoreCase)) {
			Type = IniValueType.Boolean;
			Value = false;
		} else if(c=='#') { // hex integer
			Type = IniValueType.Integer;
			long lVal;
			Value = Int64.TryParse(text.Remove(0,1),NumberStyles.HexNumber,CultureInfo.InvariantCulture,out lVal) ? lVal : 0;
		} else if(c=='f') { // prefixed decimal
			Type = IniValueType.Decimal;
			decimal dVal;
			Value = Decimal.TryParse(text.Remove(0, 1), NumberStyles.Any, CultureInfo.InvariantCulture, out dVal) ? dVal : Decimal.Zero;
		} else if(text=="<>") {
			// Only the "<>" marker is on the key line; Parse reads the encoded data from the lines
			// after it and fills Value.
			Type = IniValueType.Bytes; // inline byte stream follows
		} else {
			Type = IniValueType.Unknown; // dummy what will be removed when adding to a key...
		}
	}

	/// <summary>
	/// Each branch writes the form that Parse reads back: Integers with a Format get a "0x" prefix,
	/// Decimals an "f" prefix, Strings quotes, and Bytes a block ending in "&lt;eos&gt;".
	/// </summary>
	public override string ToString() {
		switch(Type) {
		case IniValueType.Integer:
			if(!StringExtensions.IsNullOrEmpty(Format)) {
				// The Int32 check is needed because Value may hold an int as well as a long, and
				// unboxing with the wrong cast would throw.
				return "0x"+string.Format(Format, (System.Type.GetTypeCode(Value.GetType()) == TypeCode.Int32) ? (int) Value : (long) Value);
			} // else fall through
			break;
		case IniValueType.Decimal:
			// Value.ToString uses the current culture, so a decimal comma is turned into a dot for
			// the invariant parse on reload: 1,5 is written as "f1.5".
			return "f" + Value.ToString().Replace(',','.');
		case IniValueType.String:
			// Quotes, carriage returns and newlines are swapped for marker characters so the value
			// stays on one line and no inner quote ends the token early; NextToken swaps them
			// back.
			return "\"" + ((string) Value).Replace('\"', QuoteMarker).Replace('\r', CarriageReturnMarker).Replace('\n',NewlineMarker) + "\"";
		case IniValueType.Bytes:
			string s;
			if(Base64Packer.TryEncode(Value as byte[], out s)) {
				// The encoded bytes go on their own line between "<>" and "<eos>", which is the
				// layout Parse reads.
				return "<>\r\n"+s+"\r\n<eos>";
			}
			break;
		}
		return Value.ToString();
	}
}

/// <summary>
/// A key keeps its values in order; the index arguments of the IniFile getters and setters point
/// into Values.
/// </summary>
public class IniKey { // Key
	public string Name;
	public List<IniValue> Values = new List<IniValue>();

	public bool IsEmpty() { return Values.Count == 0; }
	/// <summary>
	/// Values are copied one by one with the IniValue copy constructor, so the two keys share no
	/// value objects; the Name is taken from the other key too.
	/// </summary>
	public void CopyFrom(IniKey other) {
		if(this == other) { return; }
		this.Name = other.Name;
		Values.Clear();
		foreach(IniValue v in other.Values) { Values.Add(new IniValue(v)); }
	}

	/// <summary>
	/// Cuts the first token off text and returns it, leaving the rest in text. It returns null once
	/// text is empty, and that ends the ParseValues loop.
	/// </summary>
	string NextToken(ref string text) {
		if(text=="") { return null; }
		string token = "";
		int pos = 0;
		// Quoted tokens run to the next raw quote, so commas inside quotes stay in the value; for
		// example '"a,b", 5' gives the token "a,b" in quotes and then "5".
		if(text.Length>0 && text[0]=='\"') {
			token = "\"";
			pos ++;
			while(pos < text.Length) {
				if(text[pos]=='\"') {
					token += "\"";
					pos ++;
					break;
				}
				switch(text[pos]) {
				case NewlineMarker:  token += "\n"; break;
				case CarriageReturnMarker:  token += "\r"; break;
				case QuoteMarker: token += "\""; break;
				default: token += text[pos]; break;
				}
				pos ++;
			}
			// An unterminated quoted string gets a closing quote so IniValue.Parse still sees it
			// as a string.
			if(!token.EndsWith("\"")) { token += "\""; }
		} else {
			while(pos < text.Length) {
				if(text[pos]==',') { pos ++; break; }
				token += text[pos];
				pos ++;
			}
		}
		token = token.Trim();

		// Skips spaces, control characters and extra commas between tokens, so "1, ,2" yields only
		// "1" and "2".
		while(pos < text.Length && (text[pos]<=' ' || text[pos]==',')) { pos ++; }
		if(pos < text.Length) {
			text = text.Substring(pos);
		} else {
			text = "";
		}
		return token;
	}
	/// <summary>
	/// Tokens that parse as Unknown are dropped, so a key can end up with no values at all.
	/// </summary>
	public void ParseValues(string text) {
		string token;
		while((token=NextToken(ref text)) != null) {
			IniValue v = new IniValue(token);
			if(v.Type != IniValueType.Unknown) {
				Values.Add(v);
			}
		}
	}
	public override string ToString() {
		if(Values[0].Type == IniValueType.Bytes) {
			return Values[0].ToString(); // stream... So only one value allowed
		}

		string text = "";
		foreach(IniValue v in Values) {
			if(text != "") { text += ","; }
			text += v.ToString();
		}
		return text;
	}
};

/// <summary>
/// Keys are stored by name, so a second key with the same name replaces the first.
/// </summary>
class IniSection { // Section
	 public string Name;
	 public Dictionary<string, IniKey> Keys = new Dictionary<string,IniKey>();

	/// <summary>
	/// Sorting makes the saved key order independent of insertion order; sections themselves are
	/// written in dictionary order.
	/// </summary>
	public List<IniKey> GetSortedKeys() {
		List<IniKey> res = Keys.Values.ToList();
		res.Sort((IniKey first, IniKey second) => first.Name.CompareTo(second.Name));
		return res;
	}
}

/// <summary>
/// Blank lines and lines starting with ';' are skipped. A repeated section header reopens the
/// existing section, and key lines count only after a header and when they start with a letter.
/// </summary>
public bool Parse(TextReader reader) {
	LoadError = null;
	try {
		IniSection section=null;
		string s;
		while((s=reader.ReadLine()) != null) {
			s = s.Trim();
			if(s!="" && s[0]!=';') {
				if(s.StartsWith("[") && s.EndsWith("]")) {
					s = s.Substring(1, s.Length-2);
					if(!sections.TryGetValue(s, out section)) {
						section = new IniSection(){Name = s};
						sections[s] = section;
					}
				} else if(section!=null && Char.IsLetter(s[0])) {
					// Splitting at the first '=' only lets values contain '=' themselves.
					string[] parts = s.Split(new char[] {'='}, 2);
					if(parts.Length == 2) {
						IniKey k = new IniKey(){Name = parts[0]};
						k.ParseValues(parts[1]);
						// A key with no usable values is not stored.
						if(!k.IsEmpty()) {
							if(k.Values[0].Type == IniValueType.Bytes) { // Load inline byte stream
								string hs = "";
								// The following lines, trimmed, are joined until a line that is
								// exactly "<eos>" or the end of the input.
								while((s=reader.ReadLine()) != null) {
									s = s.Trim();
									if(s == "<eos>") { break; }
									hs += s;
								}
								var data = new MemoryStream();
								// When decoding fails the key is skipped, and the lines read for
								// it are not parsed again.
								if(!Base64Packer.TryDecode(hs, data)) { continue; }
								k.Values[0].Value = data.ToArray();
							}
							section.Keys[k.Name] = k;
						}
					}
				}
			}
		}
		// True when any section exists, including sections from an earlier load or a header with
		// no keys.
		return !IsEmpty();
	} catch(Exception ex) { LoadError = ex.ToString(); }
	return false;
}

public bool SaveToFile(string path) {
	SaveError = null;
	try {
		// OpenOrCreate keeps an existing file, so SetLength(0) is needed to cut away old content
		// longer than the new text.
		using(FileStream stream = new FileStream(path, FileMode.OpenOrCreate, FileAccess.Write)) {
			stream.SetLength(0);
			return SaveToStream(stream);
		}
	} catch(Exception ex) { SaveError = ex.ToString(); }
	return false;
}

public bool SaveToStream(Stream stream) {
	SaveError = null;
	try {
		// Disposing the writer also closes the stream passed in.
		using(TextWriter writer = new StreamWriter(stream, Encoding)) {
			foreach(var section in sections.Values) {
				// First() is compared by reference, so a blank line goes before every section
				// except the first.
				if(section != sections.Values.First()) { writer.WriteLine(""); }
				writer.WriteLine("["+section.Name+"]");
				foreach(var key in section.GetSortedKeys()) {
					writer.WriteLine(key.Name+"="+key.ToString());
				}
			}
		}
		return true;
	} catch(Exception ex) { SaveError = ex.ToString(); }
	return false;
}

/// <summary>
/// Builds the same text as SaveToStream but with CRLF endings, optionally starting with the byte
/// order mark character.
/// </summary>
public string ToText(bool withByteOrderMark) {
	try {
		var str = withByteOrderMark ? new StringBuilder("\uFEFF") : new StringBuilder();
		foreach(var section in sections.Values) {
			if(section != sections.Values.First()) { str.Append("\r\n"); }
			str.Append("["+section.Name+"]\r\n");
			foreach(var key in section.GetSortedKeys()) {
				str.Append(key.Name+"="+key.ToString()+"\r\n");
			}
		}
		return str.ToString();
	} catch { }
	// On any exception the object's default text is returned instead of the INI text.
	return base.ToString();
}

/// <summary>
/// Same text as ToText(true); CloneFiltered reloads this output.
/// </summary>
public override string ToString() {
	try {
		var str = new StringBuilder("\uFEFF");
		foreach(var section in sections.Values) {
			if(section != sections.Values.First()) { str.Append("\r\n"); }
			str.Append("["+section.Name+"]\r\n");
			foreach(var key in section.GetSortedKeys()) {
				str.Append(key.Name+"="+key.ToString()+"\r\n");
			}
		}
		return str.ToString();
	} catch { }
	return base.ToString();
}

/// <summary>
/// Index -1 picks the last value; any other out-of-range index gives null.
/// </summary>
IniValue FindValue(string section, string key, int index ) {
	IniSection sec;
	if(sections.TryGetValue(section, out sec) && sec.Keys.ContainsKey(key)) {
		var k = sec.Keys[key];
		if(index >= 0 && index < k.Values.Count) {
			return k.Values[index];
		} else if(index == -1 /* most common */ ) {
			return k.Values.Last();
		}
	}
	return null; // caller should test value and are supposed be prepared for null...
}

/// <summary>
/// The value returned is filled in by the calling setter, which overwrites the placeholder.
/// </summary>
IniValue GetOrCreateValue(string section, string key, int index ) {
	IniSection sec;
	if(!sections.TryGetValue(section, out sec)) {
		sec = new IniSection(){Name = section};
		sections[section] = sec;
	}
	IniKey k;
	if(sec.Keys.ContainsKey(key)) {
		k = sec.Keys[key];
	} else {
		k = new IniKey(){Name = key};
		// A new key starts with one placeholder value -1, so index 0 on a new key returns that
		// placeholder rather than adding a second value.
		k.ParseValues("-1");
		sec.Keys[key] = k;
	}
	// With a key holding 1 value: index 0 returns it, index 1 appends a new value, index 3 returns
	// null and the setter does nothing; a negative index appends at the end.
	if(index < 0) { index = k.Values.Count; }
	if(index < k.Values.Count) {
		return k.Values[index];
	} else if(index == k.Values.Count) {
		var v = new IniValue("-1");
		k.Values.Add(v);
		return v;
	} else {
		return null; // can not create new values in between existing ones
	}
}

public List<string> GetSectionNames(string prefix = null) {
	List<string> res = new List<string>();
	foreach(var section in sections.Values) {
		if(!StringExtensions.IsNullOrEmpty(prefix)) {
			// Only the first min(prefix, name) characters are compared without regard to case, so
			// prefix "Log" matches "LogA", "log" and also the shorter name "Lo".
			var len = Math.Min(prefix.Length, section.Name.Length);
			if(string.Compare(prefix, 0, section.Name, 0, len, StringComparison.InvariantCultureIgnoreCase)==0) {
				res.Add(section.Name);
			}
		} else {
			res.Add(section.Name);
		}
	}
	// An empty result is returned as null, not as an empty list.
	return res.Count!=0 ? res : null;
}

public List<string> GetKeyNames(string section, string prefix = null) {
	IniSection sec;
	if(!sections.TryGetValue(section, out sec) || sec.Keys.Count==0) {
		return null;
	}
	List<string> res = new List<string>();
	foreach(var k in sec.Keys.Values) {
		if(!StringExtensions.IsNullOrEmpty(prefix)) {
			var len = Math.Min(prefix.Length, k.Name.Length);
			if(string.Compare(prefix, 0, k.Name, 0, len, StringComparison.InvariantCultureIgnoreCase)==0) {
				res.Add(k.Name);
			}
		} else {
			res.Add(k.Name);
		}
	}
	return res.Count!=0 ? res : null;
}

public bool HasSection(string section) { return sections.ContainsKey(section); }

public bool HasValue(string section, string key, int index = -1) {
	IniSection e;
	if(!sections.TryGetValue(section, out e)) { return false; }
	// A negative index only asks whether the key exists.
	return e.Keys.ContainsKey(key) && (index<0 || index<e.Keys[key].Values.Count);
}
// Return key so can use functions to query some aspects itself. Like key.Values count (array).
public IniKey GetKey(string section, string key) {
	IniSection e;
	if(!sections.TryGetValue(section, out e)) { return null; }
	if(!e.Keys.ContainsKey(key)) { return null; }
	return e.Keys[key];
}
// you can read and manipulate keys as desired using the IniKey interface by passing an modified one back overwriting the actual...
public void ReplaceKey(string section, IniKey key) {
	IniSection e;
	if(sections.TryGetValue(section, out e)) {
		// The given key object itself is stored under its Name, replacing any key of that name;
		// nothing happens if the section is missing.
		e.Keys[key.Name] = key;
	}
}

// Stores a copy of the key under the section; the section is created when missing.
public void SetKey(string section, IniKey key) {
	// Creating value 0 first makes sure the section and key exist, so GetKey cannot return null
	// before the copy.
	GetOrCreateValue(section, key.Name, 0);
	GetKey(section, key.Name).CopyFrom(key);
}

public bool RemoveSection(string section) {
	if(sections.ContainsKey(section)) {
		sections.Remove(section);
		return true;
	}
	return false;
}

public bool RenameSection(string section, string newName) {
	IniSection e;
	if(!sections.TryGetValue(section, out e)) { return false; }
	sections.Remove(section);
	e.Name = newName;
	// Any section already named newName is replaced.
	sections[e.Name] = e;
	return true;
}

public bool RemoveKey(string section, string key) {
	IniSection e;
	if(!sections.TryGetValue(section, out e)) { return false; }

	if(e.Keys.ContainsKey(key)) {
		e.Keys.Remove(key);
		return true;
	}

	return false;
}

public void RemoveKeys(string sectionPrefix, params string[] keys) {
	// A null or empty prefix lists every section, so the keys are removed from all of them.
	var names = GetSectionNames(sectionPrefix);
	if(names == null) { return; }
	foreach(var name in names) {
		foreach(var k in keys) {
			RemoveKey(name, k);
		}
	}
}

public bool RenameKey(string section, string key, string newName) {
	if(sections.ContainsKey(section)) {
		var sec = sections[section];
		// Renaming onto an existing key name is refused, so no key is overwritten.
		if(sec.Keys.ContainsKey(key) && !sec.Keys.ContainsKey(newName)) {
			var k = sec.Keys[key];
			k.Name = newName;
			sec.Keys[newName] = k;
			sec.Keys.Remove(key);
			return true;
		}
	}
	return false;
}

public bool CopyKey(IniFile source, string section, string key) {
	// Add or overwrites the key if actual key already exists...
	var k = source.GetKey(section, key);
	if(k==null) { return false; }

	// The target key is created if needed, then replaced by a copy of the source key's values.
	GetOrCreateValue(section, key, 0);
	var t = GetKey(section, key);
	if(t==null) { return false; }
	t.CopyFrom(k);
	return true;
}

public bool CopyKeyToSection(IniFile source, string sourceSection, string targetSection, string key) {
	var k = source.GetKey(sourceSection, key);
	if(k==null) { return false; }

	GetOrCreateValue(targetSection, key, 0);
	var t = GetKey(targetSection, key);
	if(t==null) { return false; }
	t.CopyFrom(k);
	return true;
}

public bool CopyKeyRenamed(IniFile source, string sourceSection, string sourceKey, string targetSection, string targetKey) {
	var k = source.GetKey(sourceSection, sourceKey);
	if(k==null) { return false; }

	GetOrCreateValue(targetSection, targetKey, 0);
	var t = GetKey(targetSection, targetKey);
	if(t==null) { return false; }
	t.CopyFrom(k);
	// CopyFrom took the source key's name, so the target name is set again afterwards.
	t.Name = targetKey;
	return true;
}

public IniFile CloneFiltered(string prefix = null) {
	IniFile result = new IniFile();
	// The copy is made by writing this file out as text and parsing it back, so it shares no
	// objects with this file.
	result.LoadFromResource(ToString());
	if(!StringExtensions.IsNullOrEmpty(prefix)) {
		var names = result.GetSectionNames();
		if(names!=null) {
			foreach(var sec in names) {
				var len = Math.Min(prefix.Length, sec.Length);
				if(string.Compare(prefix, 0, sec, 0, len, StringComparison.InvariantCultureIgnoreCase)!=0) {
					result.RemoveSection(sec);
				}
			}
		}
	}
	return result;
}

// Merges the sections of another file; keys that already exist are replaced only when overwriting.
public void MergeFrom(IniFile other, bool overwrite = true) {
	if(other == null) { return; }
	// Sections and keys of the other file are stored as the same objects, not copies, so later
	// changes through either file show in both.
	foreach(var sec in other.sections.Values) {
		if(sections.ContainsKey(sec.Name)) {
			var t = sections[sec.Name];
			foreach(var k in sec.Keys.Values) {
				if(t.Keys.ContainsKey(k.Name)) {
					if(overwrite) { // overwrite
						t.Keys[k.Name] = k;
					}
				} else {
					t.Keys[k.Name] = k;
				}
			}
		} else { // append other section
			sections[sec.Name] = sec;
		}
	}
}

// Merges one named section of another file; keys that already exist are replaced only when overwriting.
public void MergeSection(IniFile other, string section, bool overwrite = true) {
	// Only the section whose name matches exactly (case-sensitive) is merged.
	foreach(var sec in other.sections.Values) {
		if(sec.Name==section) {
			if(sections.ContainsKey(sec.Name)) {
				var t = sections[sec.Name];
				foreach(var k in sec.Keys.Values) {
					if(t.Keys.ContainsKey(k.Name)) {
						if(overwrite) { // overwrite
							t.Keys[k.Name] = k;
						}
					} else {
						t.Keys[k.Name] = k;
					}
				}
			} else { // append other section
				sections[sec.Name] = sec;
			}
		}
	}
}
// Set an array of string entries into keys named by a prefix and a number
public void SetIndexedStrings(List<string> values, string section, string keyPrefix, int index = 0) {
	// Each string goes to its own key, named prefix plus position, for example "File0", "File1".
	if(!CollectionExtensions.IsNullOrEmpty(values)) {
		for(int i = 0; i < values.Count; i ++) {
			SetString(section, keyPrefix+i, values[i], index);
		}
	}
}

public List<string> GetIndexedStrings(string section, string keyPrefix, int index = 0) {
	List<string> res = null;
	for(int i = 0;; i ++) {
		var t = GetString(section, keyPrefix+i, null, index);
		// Reading stops at the first missing, non-string or empty entry, so an empty string in the
		// middle cuts the list short.
		if(StringExtensions.IsNullOrEmpty(t)) { break; }
		if(res == null) { res = new List<string>(); }
		res.Add(t);
	}
	return res;
}
// Set an array of integer entries into keys named by a prefix and a number
public void SetIndexedInts(List<int> values, string section, string keyPrefix, int index = 0) {
	if(!CollectionExtensions.IsNullOrEmpty(values)) {
		for(int i = 0; i < values.Count; i ++) {
			SetInt(section, keyPrefix+i, values[i], index);
		}
	}
}

public List<int> GetIndexedInts(string section, string keyPrefix, int index = 0) {
		List<int> res = null;
		for(int i = 0;; i ++) {
			// Stops at the first missing key; a key that is not an integer is read as -1.
			if(!HasValue(section, keyPrefix+i, index)) { break; }
			var l = GetInt(section, keyPrefix+i, -1, index);
			if(res == null) { res = new List<int>(); }
			res.Add(l);
		}
		return res;
}

public static IniFile FromResource(string text) {
	// Returns null for empty input or when loading fails.
	if(StringExtensions.IsNullOrEmpty(text)) { return null; }
	IniFile res = new IniFile();
	if(!res.LoadFromResource(text)) { return null; }
	return res;
}

public static IniFile FromFile(string path) {
	if(StringExtensions.IsNullOrEmpty(path)) { return null; }
	IniFile res = new IniFile();
	if(!res.LoadFromFile(path)) { return null; }
	return res;
}

/// <summary>
/// On failure the load exception text is returned through error.
/// </summary>
public static IniFile TryLoadFromFile(string path, out string error) {
	error = null;
	if(StringExtensions.IsNullOrEmpty(path)) { return null; }
	IniFile res = new IniFile();
	if(res.LoadFromFile(path)) { return res; }
	error = res.LoadError;
	return null;
}

// Keys of this file that are missing in or differ from the other file.
public IniFile GetDifferences(IniFile other) {
	// Key text is compared as written out by IniKey.ToString; sections or keys found only in the
	// other file are not included.
	IniFile result = new IniFile();
	List<string> sectionNames;
	if((sectionNames = GetSectionNames()) != null) {
		foreach(var sec in sectionNames) {
			List<string> keyNames;
			if((keyNames = GetKeyNames(sec)) != null) {
				foreach(var k in keyNames) {
					if(other.HasValue(sec, k)) {
						if(GetKey(sec, k).ToString() != other.GetKey(sec, k).ToString()) {
							result.CopyKey(this, sec, k);
						}
					} else {
						result.CopyKey(this, sec, k);
					}
				}
			}
		}
	}
	return result;
}

public long GetLong(string section, string key, long defaultValue, int index = 0) {
	var v = FindValue(section, key, index);
	// Convert.ToInt64 accepts both the long values from parsing and the int values SetObject
	// stores for booleans.
	if(v!=null && v.Type==IniValueType.Integer) { return Convert.ToInt64( v.Value ); }
	return defaultValue;
}

public ulong GetULong(string section, string key, ulong defaultValue, int index = 0) { return (ulong) GetLong(section, key, (long) defaultValue, index);}

public int GetInt(string section, string key, int defaultValue = 0, int index = 0) { return (int) GetLong(section, key, defaultValue, index);	 }

public int? GetNullableInt(string section, string key, int? defaultValue, int index = 0) {
	var v = FindValue(section, key, index);
	if(v!=null && v.Type==IniValueType.Integer) { return (int) Convert.ToInt64( v.Value ); }
	return defaultValue;
}

public uint GetUInt(string section, string key, uint defaultValue, int index = 0) { return (uint) GetLong(section, key, defaultValue, index);	 }

public List<int> GetIntList(string section, string key) {
	List<int> res = null;
	for(int i = 0;; i ++) {
		var v = FindValue(section, key, i);
		if(v==null || v.Type!=IniValueType.Integer) { break; }
		if(res==null) { res = new List<int>(); }
		res.Add( (int) Convert.ToInt64( v.Value ) );
	}
	return res;
}

public T GetEnum<T>(string section, string key, T defaultValue = default, int index = 0) where T : struct, Enum {
	T res;
	var text = GetString(section, key, null, index);
	if(!StringExtensions.IsNullOrEmpty(text) && Enum.TryParse<T>(text, true, out res))  { return res; }
	// Falls back to the number stored for the key when the text is not an enum name.
	return (T) (object) GetInt(section, key, (int) (object) defaultValue, index);
}

public List<T> GetEnumList<T>(string section, string key, List<T> defaultValue = null, int startIndex = 0) where T : struct, Enum {
	List<T> res = null;
	// Runs while the index exists; entries that are not enum names are skipped, and a non-string
	// entry stops the loop.
	for(int i = startIndex; HasValue(section, key, i); ++i) {
		var text = GetString(section, key, null, i);
		if(text == null) { break; }
		T val;
		if(Enum.TryParse<T>(text, true, out val)) {
			if(res==null) { res = new List<T>(); }
			res.Add(val);
		}
	}
	return res ?? defaultValue;
}

public bool GetBool(string section, string key, bool defaultValue = false, int index = 0) {
	var v = FindValue(section, key, index);
	if(v!=null) {
		switch(v.Type) {
		case IniValueType.Boolean:
			return (bool) v.Value;
		case IniValueType.Integer:
			// Integers count as booleans: zero is false and any other number true.
			return Convert.ToInt64(v.Value) != 0;
		}
	}
	return defaultValue;
}

public bool? GetNullableBool(string section, string key, bool? defaultValue, int index = 0) {
	var v = FindValue(section, key, index);
	if(v!=null) {
		switch(v.Type) {
		case IniValueType.Boolean:
			return (bool) v.Value;
		case IniValueType.Integer:
			return Convert.ToInt64(v.Value) != 0;
		}
	}
	return defaultValue;
}

public DateTime? GetNullableDateTime(string section, string key, DateTime? defaultValue, int index = 0) {
	try {
		// Dates are stored as the long from DateTime.ToBinary; the value 0, also used when no
		// default is given, means null.
		var l = GetLong(section, key, defaultValue?.ToBinary() ?? 0, index);
		return l==0 ? (DateTime?) null : DateTime.FromBinary(l);
	} catch { return (DateTime?) null; }
}

public decimal GetDecimal(string section, string key, decimal defaultValue, int index = 0) {
	var v = FindValue(section, key, index);
	if(v!=null) {
		switch(v.Type) {
		case IniValueType.Decimal:
			return Convert.ToDecimal(v.Value);
		case IniValueType.Integer:
			return (decimal) Convert.ToInt64(v.Value);
		}
	}
	return defaultValue;
}

public decimal? GetNullableDecimal(string section, string key, decimal? defaultValue, int index = 0) {
	var v = FindValue(section, key, index);
	if(v!=null) {
		switch(v.Type) {
		case IniValueType.Decimal:
			return Convert.ToDecimal(v.Value);
		case IniValueType.Integer:
			return (decimal) Convert.ToInt64(v.Value);
		}
	}
	return defaultValue;
}

public string GetString(string section, string key, string defaultValue = "", int index = 0)  {
	var v = FindValue(section, key, index);
	// A value of another type, such as an integer, gives the default rather than its text.
	return (v!=null && v.Type==IniValueType.String) ? v.Value.ToString() : defaultValue;
}

public string GetPackedString(string section, string key, string defaultValue = "", int index = 0)  {
	string res;
	if((res=GetString(section, key, null, index))!=null) {
		try {
			using(var ms = new System.IO.MemoryStream()) {
				// When the text decodes, it is returned as UTF-8 text; otherwise the stored text
				// is returned as it is.
				if(Base64Packer.TryDecode(res, ms)) {
					ms.Position = 0;
					return StringExtensions.FromUtf8Bytes(ms.ToArray(), "");
				}
			}
		} catch { }
		return res;
	}
	return defaultValue;
}

public string GetPackedText(string section, string key, string defaultValue = "", int index = 0) {
	try {
		var res = GetString(section, key, null, index);
		if(res!=null) {
			using(var ms = new System.IO.MemoryStream()) {
				// Unlike GetPackedString, the decoded bytes are read as Unicode text, and text
				// that does not decode gives the default.
				if(Base64Packer.TryDecode(res, ms)) {
					ms.Position = 0;
					return StringExtensions.FromUnicodeBytes(ms.ToArray(), "");
				}
			}
		}
	} catch { }
	return defaultValue;
}

public List<string> GetStringList(string section, string key, List<string> defaultValue = null)  {
	List<string> res = null;
	for(int i = 0;; i ++) {
		var t = GetString(section, key, null, i);
		// The list ends at the first index that is missing or not a string.
		if(t==null) { break; }
		if(res==null) { res = new List<string>(); }
		res.Add(t);
	}
	return !CollectionExtensions.IsNullOrEmpty(res) ? res : defaultValue;
}

public List<string> GetPackedStringList(string section, string key, List<string> defaultValue = null) {
	List<string> res = null;
	for(int i = 0;; i ++) {
		var t = GetPackedString(section, key, null, i);
		if(t==null) { break; }
		if(res==null) { res = new List<string>(); }
		res.Add(t);
	}
	return !CollectionExtensions.IsNullOrEmpty(res) ? res : defaultValue;
}

public byte[] GetBytes(string section, string key) {
	var v = FindValue(section, key, 0);
	// Returns the stored array itself, so changes to it change the file's data; GetBytesClone
	// returns a copy.
	return (v!=null && v.Type==IniValueType.Bytes) ? (v.Value as byte[]) : null;
}

public byte[] GetBytesClone(string section, string key) {
	var v = FindValue(section, key, 0);
	return (v!=null && v.Type==IniValueType.Bytes) ? (v.Value as byte[]).Clone() as byte[] : null;
}

public object GetObject(string section, string key, int index = 0) {
	var v = FindValue(section, key, index);
	return v!=null ? v.Value : null;
}


public void SetLong(string section, string key, long value, int index = 0, string format = null) {
	// A null value means the index was beyond the end of the list, and nothing is set.
	var v = GetOrCreateValue(section, key, index);
	if(v!=null) {
		v.Type = IniValueType.Integer;
		// Setting the format to null means the value is written in decimal; a format such as
		// "{0:X8}" writes it as "0x" plus hex digits.
		v.Format = format;
		v.Value = value;
	}
}

public void SetULong(string section, string key, ulong value, int index = 0, string format = null) { SetLong(section, key, (long) value, index, format);	 }

public void SetInt(string section, string key, int value, int index = 0, string format = null) { SetLong(section, key, value, index, format);	 }

public void SetUInt(string section, string key, uint value, int index = 0, string format = null) { SetLong(section, key, value, index, format);	 }

// Drops the values from index count on, left by a longer list saved before. A key keeps at least
// one value, as a key with none can't be saved.
void DropValuesFrom(string section, string key, int count) {
	var k = GetKey(section, key);
	if(k!=null && count > 0 && k.Values.Count > count) { k.Values.RemoveRange(count, k.Values.Count - count); }
}

public void SetIntList(string section, string key, List<int> values) {
	if(!CollectionExtensions.IsNullOrEmpty(values)) {
		int i = 0;
		foreach(var v in values) {
			SetInt(section, key, v, i ++);
		}
		DropValuesFrom(section, key, i);
	}
}

public void SetInts(string section, string key, params int[] values) {
	// Indexes 0 to n-1 are overwritten; values after them are left in place.
	if(values != null) {
		int i = 0;
		foreach(var v in values) {
			SetInt(section, key, v, i ++);
		}
	}
}

public void SetEnum<T>(string section, string key, T value, int index = 0) where T : Enum {
	// Enum.GetName gives null for an undefined value, which SetString stores as an empty string.
	SetString(section, key, Enum.GetName(typeof(T), value), index);
}

public void SetEnumList<T>(string section, string key, List<T> values, int startIndex = 0) where T : Enum {
	if(!CollectionExtensions.IsNullOrEmpty(values)) {
		int i = startIndex;
		foreach(var v in values) {
			SetString(section, key, v.ToString(), i ++);
		}
		DropValuesFrom(section, key, i);
	}
}

public void SetBool(string section, string key, bool value, int index = 0) {
	var v = GetOrCreateValue(section, key, index);
	if(v!=null) {
		v.Type = IniValueType.Boolean;
		v.Value = value;
	}
}

public void SetNullableDateTime(string section, string key, DateTime? value, int index = 0) {
	if(value!=null) {
		SetLong(section, key, ((DateTime) value).ToBinary(), index);
	}
}

public void SetDecimal(string section, string key, decimal value, int index = 0) {
	var v = GetOrCreateValue(section, key, index);
	if(v!=null) {
		v.Type = IniValueType.Decimal;
		v.Value = value;
	}
}

public void SetDecimals(string section, string key, params decimal[] values) {
	if(values != null) {
		int i = 0;
		foreach(var v in values) {
			SetDecimal(section, key, v, i ++);
		}
	}
}

public void SetString(string section, string key, string value, int index = 0) {
	var v = GetOrCreateValue(section, key, index);
	if(v!=null) {
		v.Type = IniValueType.String;
		// A null value is stored as an empty string.
		v.Value = value ?? "";
	}
}

public void SetEncodedString(string section, string key, string value, int index = 0) {
	// Empty or null text is stored as it is, without encoding.
	if(StringExtensions.IsNullOrEmpty(value)) {
		SetString(section, key, value, index);
		return;
	}
	try {
		string s;
		// The value is stored as encoded UTF-8 bytes, which GetPackedString decodes back; if
		// encoding fails nothing is stored.
		if(Base64Packer.TryEncode(StringExtensions.ToUtf8Bytes(value), out s)) {
			SetString(section, key, s, index);
		}
	} catch { }
}

public void SetStrings(string section, string key, params string[] values) {
	if(values != null) {
		int i = 0;
		foreach(var v in values) {
			SetString(section, key, v, i ++);
		}
		DropValuesFrom(section, key, i);
	}
}

public void SetStringList(string section, string key, List<string> values) {
	if(!CollectionExtensions.IsNullOrEmpty(values)) {
		int i = 0;
		foreach(var v in values) {
			SetString(section, key, v, i ++);
		}
		DropValuesFrom(section, key, i);
	}
}
public void SetEncodedStringList(string section, string key, List<string> values) {
	if(!CollectionExtensions.IsNullOrEmpty(values)) {
		int i = 0;
		foreach(var v in values) {
			SetEncodedString(section, key, v, i ++);
		}
		DropValuesFrom(section, key, i);
	}
}

public void AppendStringList(string section, string key, List<string> values) {
	if(!CollectionExtensions.IsNullOrEmpty(values)) {
		var k = GetKey(section, key);
		if(k==null) {
			SetStringList(section, key, values);
			return;
		}
		// New strings are added after the existing values, since an index equal to the count
		// appends.
		var next = k.Values.Count;
		foreach(var s in values) {
			SetString(section, key, s, next ++);
		}
	}
}

public void SetBytes(string section, string key, byte[] value) {
	// Null or empty arrays are ignored; otherwise the array itself is stored in value 0.
	if(CollectionExtensions.IsNullOrEmpty(value)) { return; }
	var v = GetOrCreateValue(section, key, 0);
	if(v!=null) {
		v.Type = IniValueType.Bytes;
		v.Value = value;
	}
}

public void SetObject(string section, string key, object value, int index = 0) {
	if(value==null) { return; }

	var v = GetOrCreateValue(section, key, index);
	if(v!=null) {
		// The type is chosen by its runtime type name in lower case, for example "int32" for an
		// int.
		switch(value.GetType().Name.ToLowerInvariant()) {
		case "string":
			v.Type = IniValueType.String;
			v.Value = value;
			break;
		case "boolean":
			v.Type = IniValueType.Integer;
			// Booleans are stored as the integer 1 or 0, which GetBool reads back as true or
			// false.
			v.Value = ((bool) value) ? 1 : 0;
			break;
		case "char":
		case "int16":
		case "uint16":
		case "int32":
		case "uint32":
		case "int64":
		case "uint64":
			v.Type = IniValueType.Integer;
			v.Format = null;
			v.Value = value;
			break;
		case "decimal":
		// Single and double are marked Decimal, but the original float or double object is kept as
		// Value.
		case "single":
		case "double":
			v.Type = IniValueType.Decimal;
			v.Value = value;
			break;
		default:
			// Any other type is kept with type Unknown and is written out through its own
			// ToString.
			v.Type = IniValueType.Unknown;
			v.Value = value;
			break;
		}
	}
}
}
/// <summary>
/// The IniFile that FCUtils' AppSettingsEx builds on; its callers use only IniFile's members.
/// </summary>
public class IniFileEx : IniFile { }
}
