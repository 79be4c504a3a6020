using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using TaskProcessor.Communicator;

namespace Utils.Controls
{
	// The grid rows PropertyItemList creates. Each keeps the value shown and edited, its default
	// (a row whose value differs from it shows bold), and writes the value to its Section/Name
	// entry (at SaveIndex) of an INI. A ValueConverter, where set, gives the value written.

	/// <summary>A row with a default to compare with: shown bold while it differs.</summary>
	public abstract class ValueItemBase : ItemBase
	{
		public FontWeight FontWeight
		{
			get { return IsDefault ? FontWeights.Normal : FontWeights.Bold; }
			set { }
		}

		protected object Converted(object value) { return ValueConverter != null ? ValueConverter(this) : value; }

		/// <summary>The lines of a multi-line text; null or "" gives an empty list.</summary>
		protected static List<string> Lines(string text)
		{
			return text.IsNullOrEmpty() ? new List<string>() : text.Replace("\r", "").Split('\n').ToList();
		}
	}

	/// <summary>A "---" line between the rows of a group.</summary>
	public class SeparatorItem : ItemBase
	{
		public override string DisplayValue { get { return ""; } }
		public override void SaveToIni(IniFile ini) { }
		public override ItemBase Clone() { var it = new SeparatorItem(); it.Assign(this); return it; }
	}

	public class BoolItem : ValueItemBase
	{
		readonly List<ItemBase> dependents = new List<ItemBase>();
		bool condition;

		/// <summary>The rows that are enabled only while this one is checked.</summary>
		public bool Condition
		{
			get { return condition; }
			set
			{
				condition = value;
				foreach (var d in dependents) { d.Enabled = value; d.OnPropertyChanged(""); }
				OnPropertyChanged("");
			}
		}
		public bool? DefaultValue { get; set; }

		public void AddDependencyItem(ItemBase item)
		{
			dependents.Add(item);
			item.Enabled = Condition;
		}

		public override string DisplayValue { get { return Condition ? "Yes" : "No"; } }
		public override bool IsDefault { get { return DefaultValue == null || Condition == DefaultValue; } }
		public override void SaveToIni(IniFile ini) { ini.SetBool(Section, Name, Convert.ToBoolean(Converted(Condition)), SaveIndex); }
		public override ItemBase Clone() { var it = new BoolItem(); it.Assign(this); return it; }
		protected override void Assign(ItemBase rhs)
		{
			base.Assign(rhs);
			if (rhs is BoolItem b) { condition = b.condition; DefaultValue = b.DefaultValue; }
		}
	}

	public class DecimalItem : ValueItemBase
	{
		decimal value;
		public decimal Value { get { return value; } set { this.value = value; OnPropertyChanged(""); } }
		public decimal? DefaultValue { get; set; }
		public override string DisplayValue { get { return Value.ToString(System.Globalization.CultureInfo.InvariantCulture); } }
		public override bool IsDefault { get { return DefaultValue == null || Value == DefaultValue; } }
		public override void SaveToIni(IniFile ini) { ini.SetDecimal(Section, Name, Convert.ToDecimal(Converted(Value)), SaveIndex); }
		public override ItemBase Clone() { var it = new DecimalItem(); it.Assign(this); return it; }
		protected override void Assign(ItemBase rhs)
		{
			base.Assign(rhs);
			if (rhs is DecimalItem d) { value = d.value; DefaultValue = d.DefaultValue; }
		}
	}

	public class LongItem : ValueItemBase
	{
		long value;
		public long Value { get { return value; } set { this.value = value; OnPropertyChanged(""); } }
		public long? DefaultValue { get; set; }
		public override string DisplayValue { get { return Value.ToString(); } }
		public override bool IsDefault { get { return DefaultValue == null || Value == DefaultValue; } }
		public override void SaveToIni(IniFile ini) { ini.SetLong(Section, Name, Convert.ToInt64(Converted(Value)), SaveIndex); }
		public override ItemBase Clone() { var it = new LongItem(); it.Assign(this); return it; }
		protected override void Assign(ItemBase rhs)
		{
			base.Assign(rhs);
			if (rhs is LongItem l) { value = l.value; DefaultValue = l.DefaultValue; }
		}
	}

	/// <summary>A number edited with up/down buttons between Min and Max by Step.</summary>
	public class UpDownItem : ValueItemBase
	{
		decimal value;
		public bool Integer { get; set; }
		public decimal Value { get { return value; } set { this.value = Math.Min(Max, Math.Max(Min, value)); OnPropertyChanged(""); } }
		public decimal? DefaultValue { get; set; }
		public decimal Min { get; set; } = decimal.MinValue;
		public decimal Max { get; set; } = decimal.MaxValue;
		public decimal Step { get; set; } = 1;
		public override string DisplayValue { get { return string.Format(Format ?? "{0}", Value); } }
		public override bool IsDefault { get { return DefaultValue == null || Value == DefaultValue; } }
		public override void SaveToIni(IniFile ini)
		{
			var v = Converted(Value);
			if (Integer)
				ini.SetLong(Section, Name, Convert.ToInt64(v), SaveIndex);
			else
				ini.SetDecimal(Section, Name, Convert.ToDecimal(v), SaveIndex);
		}
		public override ItemBase Clone() { var it = new UpDownItem(); it.Assign(this); return it; }
		protected override void Assign(ItemBase rhs)
		{
			base.Assign(rhs);
			if (rhs is UpDownItem u) { Integer = u.Integer; Min = u.Min; Max = u.Max; Step = u.Step; value = u.value; DefaultValue = u.DefaultValue; }
		}
	}

	/// <summary>
	/// A choice from a list: ListNames are shown (a name may be a Separator), ListValues are
	/// written, as a number where Format is "int". SelectedText and DefaultText are names.
	/// </summary>
	public class ListTextItem : ValueItemBase
	{
		string selectedText;
		public List<object> ListNames { get; } = new List<object>();
		public List<string> ListValues { get; } = new List<string>();
		public string SelectedText { get { return selectedText; } set { selectedText = value; OnPropertyChanged(""); } }
		public string DefaultText { get; set; }

		/// <summary>Turns SelectedText and DefaultText from values into the names shown for them.</summary>
		public void FillTextByValue()
		{
			string NameOf(string v) { int i = ListValues.IndexOf(v); return i >= 0 && ListNames[i] is string s ? s : v; }
			selectedText = NameOf(selectedText);
			if (DefaultText != null)
				DefaultText = NameOf(DefaultText);
		}

		/// <summary>The value of the selected name (the name itself where no value is listed).</summary>
		public string SelectedValue
		{
			get { int i = ListNames.FindIndex(n => n as string == SelectedText); return i >= 0 ? ListValues[i] : SelectedText; }
		}

		public override string DisplayValue { get { return SelectedText; } }
		public override bool IsDefault { get { return DefaultText == null || SelectedText == DefaultText; } }
		public override void SaveToIni(IniFile ini)
		{
			var v = Converted(SelectedValue);
			if (Format == "int" && int.TryParse(Convert.ToString(v), out int n))
				ini.SetInt(Section, Name, n, SaveIndex);
			else
				ini.SetString(Section, Name, Convert.ToString(v), SaveIndex);
		}
		public override ItemBase Clone() { var it = new ListTextItem(); it.Assign(this); return it; }
		protected override void Assign(ItemBase rhs)
		{
			base.Assign(rhs);
			if (rhs is ListTextItem l)
			{
				ListNames.Clear(); ListNames.AddRange(l.ListNames);
				ListValues.Clear(); ListValues.AddRange(l.ListValues);
				selectedText = l.selectedText; DefaultText = l.DefaultText;
			}
		}
	}

	/// <summary>Several choices of a list (name -> value); written as a list of numbers ("int") or texts.</summary>
	public class ListTextMultiSelectItem : ValueItemBase
	{
		public Dictionary<string, object> ListText { get; set; }
		public Dictionary<string, object> ListSelectedText { get; set; }
		public Dictionary<string, object> ListDefaultSelectedText { get; set; }

		public override string DisplayValue { get { return string.Join(", ", ListSelectedText?.Keys ?? Enumerable.Empty<string>()); } }
		public override bool IsDefault
		{
			get { return ListDefaultSelectedText == null || (ListSelectedText ?? new Dictionary<string, object>()).Keys.OrderBy(k => k).SequenceEqual(ListDefaultSelectedText.Keys.OrderBy(k => k)); }
		}
		public override void SaveToIni(IniFile ini)
		{
			var values = ListSelectedText?.Values.ToList() ?? new List<object>();
			ini.RemoveKey(Section, Name);
			if (Format == "int")
				ini.SetIntList(Section, Name, values.Select(v => Convert.ToInt32(v)).ToList());
			else
				ini.SetStringList(Section, Name, values.Select(v => v.ToString()).ToList());
		}
		public override ItemBase Clone() { var it = new ListTextMultiSelectItem(); it.Assign(this); return it; }
		protected override void Assign(ItemBase rhs)
		{
			base.Assign(rhs);
			if (rhs is ListTextMultiSelectItem m)
			{
				ListText = m.ListText == null ? null : new Dictionary<string, object>(m.ListText);
				ListSelectedText = m.ListSelectedText == null ? null : new Dictionary<string, object>(m.ListSelectedText);
				ListDefaultSelectedText = m.ListDefaultSelectedText == null ? null : new Dictionary<string, object>(m.ListDefaultSelectedText);
			}
		}
	}

	/// <summary>A choice from a list and a check box with it: the value at index 0, the check at index 1.</summary>
	public class ListBoxWithCheckBoxItem : ValueItemBase
	{
		public List<LBWCBX_DataItem> List { get; } = new List<LBWCBX_DataItem>();
		public string SelectedText { get; set; }
		public string DefaultText { get; set; }
		public bool Condition { get; set; }
		public bool? DefaultCondition { get; set; }
		public string ConditionText { get; set; }

		public override string DisplayValue { get { return SelectedText + (Condition ? ", " + ConditionText : ""); } }
		public override bool IsDefault { get { return (DefaultText == null || SelectedText == DefaultText) && (DefaultCondition == null || Condition == DefaultCondition); } }
		public override void SaveToIni(IniFile ini)
		{
			var v = List.Find(x => x.Name as string == SelectedText)?.Value ?? SelectedText;
			if (Format == "int" && int.TryParse(v, out int n))
				ini.SetInt(Section, Name, n, 0);
			else
				ini.SetString(Section, Name, v, 0);
			ini.SetBool(Section, Name, Condition, 1);
		}
		public override ItemBase Clone() { var it = new ListBoxWithCheckBoxItem(); it.Assign(this); return it; }
		protected override void Assign(ItemBase rhs)
		{
			base.Assign(rhs);
			if (rhs is ListBoxWithCheckBoxItem l)
			{
				List.Clear(); List.AddRange(l.List);
				SelectedText = l.SelectedText; DefaultText = l.DefaultText;
				Condition = l.Condition; DefaultCondition = l.DefaultCondition; ConditionText = l.ConditionText;
			}
		}
	}

	/// <summary>
	/// A list that its owner fills (OnFillList) and may change when an item is picked
	/// (OnItemSelected returns false to keep the old selection); OnSave writes it.
	/// </summary>
	public class SelfModifyingListTextItem : ValueItemBase
	{
		object selectedValue;
		public List<object> ListNames { get; } = new List<object>();
		public object SelectedValue { get { return selectedValue; } set { selectedValue = value; OnPropertyChanged(""); } }
		public object DefaultValue { get; set; }
		public Action<SelfModifyingListTextItem> OnFillList { get; set; }
		public Func<object, SelfModifyingListTextItem, bool> OnItemSelected { get; set; }
		public Action<IniFile, SelfModifyingListTextItem> OnSave { get; set; }
		public Func<object, string> GetDisplayValue { get; set; }

		/// <summary>Selects an item of the list unless its handler refuses it.</summary>
		public bool Select(object item)
		{
			if (OnItemSelected != null && !OnItemSelected((item as FrameworkElement)?.Tag, this))
				return false;
			if (SelectedValue != item && ListNames.Contains(item))
				SelectedValue = item;
			return true;
		}

		public override string DisplayValue { get { return GetDisplayValue?.Invoke(SelectedValue) ?? SelectedValue?.ToString() ?? ""; } }
		public override bool IsDefault { get { return DefaultValue == null || SelectedValue == DefaultValue; } }
		public override void SaveToIni(IniFile ini) { OnSave?.Invoke(ini, this); }
		public override ItemBase Clone() { var it = new SelfModifyingListTextItem(); it.Assign(this); return it; }
		protected override void Assign(ItemBase rhs)
		{
			base.Assign(rhs);
			if (rhs is SelfModifyingListTextItem s)
			{
				ListNames.Clear(); ListNames.AddRange(s.ListNames);
				selectedValue = s.selectedValue; DefaultValue = s.DefaultValue;
				OnFillList = s.OnFillList; OnItemSelected = s.OnItemSelected; OnSave = s.OnSave; GetDisplayValue = s.GetDisplayValue;
			}
		}
	}

	/// <summary>
	/// A two-column table: a text and a choice per row. With Format "int" the choices are written
	/// as their numbers (strIntPairs), name and number pairs as ReadDictionary reads them.
	/// </summary>
	public class StringListMixedWithComboBoxItem : ValueItemBase
	{
		public string FirstColumnHeader { get; set; }
		public string SecondColumnHeader { get; set; }
		public List<Tuple<string, string>> Values { get; set; }
		public List<Tuple<string, string>> DefaultValues { get; set; }
		public List<string> Choices { get; set; }
		public List<Tuple<string, int>> strIntPairs;

		public override string DisplayValue { get { return string.Join("; ", (Values ?? new List<Tuple<string, string>>()).Select(v => v.Item1 + ": " + v.Item2)); } }
		public override bool IsDefault { get { return DefaultValues == null || (Values ?? new List<Tuple<string, string>>()).SequenceEqual(DefaultValues); } }
		public override void SaveToIni(IniFile ini)
		{
			ini.RemoveKey(Section, Name);
			if (Values == null)
				return;
			if (Format == "int" && strIntPairs != null)
			{
				var dict = new Dictionary<string, int>();
				foreach (var v in Values)
				{
					var p = strIntPairs.Find(x => x.Item1 == v.Item2);
					if (p != null)
						dict[v.Item1] = p.Item2;
				}
				ini.WriteDictionary(Section, Name, dict);
			}
			else
				ini.SetStringList(Section, Name, Values.SelectMany(v => new[] { v.Item1, v.Item2 }).ToList());
		}
		public override ItemBase Clone() { var it = new StringListMixedWithComboBoxItem(); it.Assign(this); return it; }
		protected override void Assign(ItemBase rhs)
		{
			base.Assign(rhs);
			if (rhs is StringListMixedWithComboBoxItem s)
			{
				FirstColumnHeader = s.FirstColumnHeader; SecondColumnHeader = s.SecondColumnHeader;
				Values = s.Values?.ToList(); DefaultValues = s.DefaultValues?.ToList(); Choices = s.Choices?.ToList(); strIntPairs = s.strIntPairs;
			}
		}
	}

	/// <summary>Recurse into subfolders (at Name), and the subfolder masks to leave out (at en_SubfolderExcludeMasks).</summary>
	public class RecurseSubfoldersItem : ValueItemBase
	{
		public bool RecurseSubfolders { get; set; }
		public string en_SubfolderExcludeMasks { get; set; }
		/// <summary>One mask a line.</summary>
		public string SubfolderExcludeMasks { get; set; }
		public Tp_RecurseSubfolders DefaultValue { get; set; }

		public override string DisplayValue { get { return RecurseSubfolders ? (SubfolderExcludeMasks.IsNullOrEmpty() ? "Yes" : "Yes, except " + string.Join(", ", Lines(SubfolderExcludeMasks))) : "No"; } }
		public override bool IsDefault
		{
			get { return DefaultValue == null || RecurseSubfolders == DefaultValue.recurseSubfolders && Lines(SubfolderExcludeMasks).SequenceEqual(DefaultValue.subfolderExcludeMasks ?? new List<string>()); }
		}
		public override void SaveToIni(IniFile ini)
		{
			ini.SetBool(Section, Name, RecurseSubfolders, SaveIndex);
			ini.RemoveKey(Section, en_SubfolderExcludeMasks);
			ini.SetStringList(Section, en_SubfolderExcludeMasks, Lines(SubfolderExcludeMasks));
		}
		public override ItemBase Clone() { var it = new RecurseSubfoldersItem(); it.Assign(this); return it; }
		protected override void Assign(ItemBase rhs)
		{
			base.Assign(rhs);
			if (rhs is RecurseSubfoldersItem r) { RecurseSubfolders = r.RecurseSubfolders; en_SubfolderExcludeMasks = r.en_SubfolderExcludeMasks; SubfolderExcludeMasks = r.SubfolderExcludeMasks; DefaultValue = r.DefaultValue; }
		}
	}

	/// <summary>A text row; the text kinds differ in how they are edited and written.</summary>
	public abstract class TextValueItem : ValueItemBase
	{
		string text;
		public string Text { get { return text; } set { text = value; OnPropertyChanged(""); } }
		public string DefaultText { get; set; }
		public override string DisplayValue { get { return string.Join("; ", Lines(Text)); } }
		public override bool IsDefault { get { return DefaultText == null || (Text ?? "") == DefaultText; } }
		protected override void Assign(ItemBase rhs)
		{
			base.Assign(rhs);
			if (rhs is TextValueItem t) { text = t.text; DefaultText = t.DefaultText; }
		}
	}

	/// <summary>A page range such as "1-3,5,last".</summary>
	public class PageRangeListItem : TextValueItem
	{
		public override string DisplayValue { get { return Text; } }
		public override void SaveToIni(IniFile ini) { ini.SetString(Section, Name, Text, SaveIndex); }
		public override ItemBase Clone() { var it = new PageRangeListItem(); it.Assign(this); return it; }
	}

	/// <summary>Passwords, one a line, written encoded.</summary>
	public class PasswordStringListItem : TextValueItem
	{
		public override string DisplayValue { get { return string.Join("; ", Lines(Text).Select(p => new string('*', p.Length))); } }
		public override void SaveToIni(IniFile ini) { ini.RemoveKey(Section, Name); ini.SetEncodedStringList(Section, Name, Lines(Text)); }
		public override ItemBase Clone() { var it = new PasswordStringListItem(); it.Assign(this); return it; }
	}

	/// <summary>A multi-line text, written as a list of its lines or as one text.</summary>
	public class EditableStringListItem : TextValueItem
	{
		public bool saveAsStringList = true;
		public bool AlternateColor { get; set; }
		/// <summary>Characters that also end an item of the list, besides the line break.</summary>
		public List<char> AdditionalSeparators { get; } = new List<char>();
		/// <summary>Runs on the INI just before the text is written to it.</summary>
		public Action<IniFile> BeforeSave { get; set; }
		public override void SaveToIni(IniFile ini)
		{
			BeforeSave?.Invoke(ini);
			ini.RemoveKey(Section, Name);
			if (saveAsStringList)
				ini.SetStringList(Section, Name, Lines(Text).SelectMany(l => l.Split(AdditionalSeparators.ToArray())).Select(l => AdditionalSeparators.Count > 0 ? l.Trim() : l).Where(l => AdditionalSeparators.Count == 0 || l != "").ToList());
			else
				ini.SetString(Section, Name, Text, SaveIndex);
		}
		public override ItemBase Clone() { var it = new EditableStringListItem(); it.Assign(this); return it; }
		protected override void Assign(ItemBase rhs)
		{
			base.Assign(rhs);
			if (rhs is EditableStringListItem e) { saveAsStringList = e.saveAsStringList; AlternateColor = e.AlternateColor; AdditionalSeparators.Clear(); AdditionalSeparators.AddRange(e.AdditionalSeparators); BeforeSave = e.BeforeSave; }
		}
	}

	/// <summary>Lines where "" (two quotes) stands for an empty item (List2QuotedText).</summary>
	public class EditableQuotedStringListItem : TextValueItem
	{
		public override void SaveToIni(IniFile ini)
		{
			ini.RemoveKey(Section, Name);
			var lines = Lines(Text).Select(l => l == "\"\"" ? "" : l).ToList();
			for (int i = 0; i < lines.Count; i++)
				ini.SetString(Section, Name, lines[i], i);
		}
		public override ItemBase Clone() { var it = new EditableQuotedStringListItem(); it.Assign(this); return it; }
	}

	/// <summary>Folders, one a line.</summary>
	public class FolderStringListItem : TextValueItem
	{
		public override void SaveToIni(IniFile ini) { ini.RemoveKey(Section, Name); ini.SetStringList(Section, Name, Lines(Text)); }
		public override ItemBase Clone() { var it = new FolderStringListItem(); it.Assign(this); return it; }
	}

	/// <summary>A one-line value edited as text.</summary>
	public abstract class StringValueItem : ValueItemBase
	{
		string value;
		public string Value { get { return value; } set { this.value = value; OnPropertyChanged(""); } }
		public string DefaultValue { get; set; }
		public override string DisplayValue { get { return Value; } }
		public override bool IsDefault { get { return DefaultValue == null || Value == DefaultValue; } }
		public override void SaveToIni(IniFile ini) { ini.SetString(Section, Name, Value, SaveIndex); }
		protected override void Assign(ItemBase rhs)
		{
			base.Assign(rhs);
			if (rhs is StringValueItem s) { value = s.value; DefaultValue = s.DefaultValue; }
		}
	}

	/// <summary>A password, shown as stars and written encoded.</summary>
	public class PasswordEditItem : StringValueItem
	{
		public override string DisplayValue { get { return new string('*', (Value ?? "").Length); } }
		public override void SaveToIni(IniFile ini) { ini.SetEncodedString(Section, Name, Value, SaveIndex); }
		public override ItemBase Clone() { var it = new PasswordEditItem(); it.Assign(this); return it; }
	}

	/// <summary>A folder path; ExpandPathMacros turns its macros into the real path for browsing.</summary>
	public class FolderEditItem : StringValueItem
	{
		public Func<string, string> ExpandPathMacros { get; set; }
		public override ItemBase Clone() { var it = new FolderEditItem(); it.Assign(this); return it; }
		protected override void Assign(ItemBase rhs)
		{
			base.Assign(rhs);
			if (rhs is FolderEditItem f) ExpandPathMacros = f.ExpandPathMacros;
		}
	}

	/// <summary>A template with macros; MacrosList holds the (name, macro or submenu) pairs offered.</summary>
	public class MacrosEditItem : StringValueItem
	{
		public List<Tuple<string, object>> MacrosList { get; set; }
		public override ItemBase Clone() { var it = new MacrosEditItem(); it.Assign(this); return it; }
		protected override void Assign(ItemBase rhs)
		{
			base.Assign(rhs);
			if (rhs is MacrosEditItem m) MacrosList = m.MacrosList;
		}
	}

	/// <summary>An INI entry shown as it is (several values, or a type the grid cannot edit); written back unchanged.</summary>
	public class NonEditableItem : ItemBase
	{
		public IniFile.IniKey Entry { get; set; }
		public override string DisplayValue { get { return Entry?.ToString() ?? ""; } }
		public override void SaveToIni(IniFile ini) { if (Entry != null) ini.SetKey(Section, Entry); }
		public override ItemBase Clone() { var it = new NonEditableItem(); it.Assign(this); return it; }
		protected override void Assign(ItemBase rhs)
		{
			base.Assign(rhs);
			if (rhs is NonEditableItem n && n.Entry != null) { Entry = new IniFile.IniKey(); Entry.CopyFrom(n.Entry); }
		}
	}
}
