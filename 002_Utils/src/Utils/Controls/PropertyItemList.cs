/*
 * Collects property-editor items in a list and offers factory methods that build one typed item
 * per setting, each tagged with group, section, key name and display name, and then append it;
 * most of them also return the new item so the caller can set more on it. Choice-based items keep
 * their labels and stored values in parallel lists or label-keyed dictionaries, filled here before
 * the item is appended. Begin_SubGroup and End_SubGroup share three fields to restamp every item
 * added between the two calls. FromIniFile builds a separate plain list of items from an INI file.
 * The lookup, replace, move and remove helpers match items by Section and Name, or by GroupName
 * and Name.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using System.Windows.Media;
using TaskProcessor.Communicator;
using Utils.Gfx;
using Utils.Localization;
using static Utils.Gfx.Rgb;

namespace Utils.Controls
{
	public class PropertyItemList : List<ItemBase>
	{
		/// <summary>
		/// Index at which the current sub-group starts, captured by Begin_SubGroup and read by
		/// End_SubGroup.
		/// </summary>
		int beg;
		/// <summary>
		/// Group and sub-group names that End_SubGroup stamps onto the items added since
		/// Begin_SubGroup.
		/// </summary>
		string _groupName;
		string _subGroupName;

		/// <summary>
		/// Builds a new list holding each item's own Clone() result in the same order; how deep
		/// each copy goes depends on ItemBase.Clone.
		/// </summary>
		public PropertyItemList Clone()
		{
			PropertyItemList rv = new PropertyItemList();
			foreach (var it in this)
			{
				rv.Add(it.Clone());
			}
			return rv;
		}
		public void AddSeparator(string groupName)
		{
			// A separator row has an empty section and key name and shows "---" as its label.
			Add(new SeparatorItem() { GroupName = groupName , Section = "", Name = "", DisplayName = "---"});
		}
		public BoolItem AddBool(string groupName, string section, string name, string displayName, bool value, bool? defaultValue = null)
		{
			// The bool is stored in Condition; a null defaultValue means the item has no default.
			BoolItem it = new BoolItem() { GroupName = groupName, Section = section, Name = name, DisplayName = displayName, Condition = value , DefaultValue = defaultValue };
			Add(it);
			return it;
		}
		public DecimalItem AddFloat(string groupName, string section, string name, string displayName, decimal value, decimal? defaultValue =null)
		{
			DecimalItem it = new DecimalItem() { GroupName = groupName, Section = section, Name = name, DisplayName = displayName, Value = value, DefaultValue = defaultValue };
			Add(it);
			return it;
		}
		public LongItem AddInt(string groupName, string section, string name, string displayName, int value, int? defaultValue = null)
		{
			// The int is widened into a LongItem, so int and uint settings share one item type.
			LongItem it = new LongItem() { GroupName = groupName, Section = section, Name = name, DisplayName = displayName, Value = value, DefaultValue = defaultValue };
			Add(it);
			return it;
		}
		/// <summary>
		/// Unlike AddInt, this builds a LongItem as well but returns nothing, so the caller cannot
		/// reach the item.
		/// </summary>
		public void AddUInt(string groupName, string section, string name, string displayName, uint value, uint? defaultValue = null)
		{
			Add(new LongItem() { GroupName = groupName, Section = section, Name = name, DisplayName = displayName, Value = value, DefaultValue = defaultValue });
		}
		public StringItem AddString(string groupName, string section, string name, string displayName, string value, string defaultValue =null)
		{
			StringItem it = new StringItem() { GroupName = groupName, Section = section, Name = name, DisplayName = displayName, Text = value, DefaultValue = defaultValue };
			Add(it);
			return it;
		}
		/// <summary>
		/// Builds a non-integer spinner; when no format is given, "{0}" is used so the value is
		/// shown as it is.
		/// </summary>
		public UpDownItem AddFloatUpDown(string groupName, string section, string name, string displayName, decimal value, decimal? defValue, decimal min, decimal max, decimal step, string format=null)
		{
			UpDownItem it = new UpDownItem() { GroupName = groupName, Section = section,
				Name = name, DisplayName = displayName, Integer = false, Value = value, DefaultValue = defValue, Min = min, Max = max, Step = step , Format = format ?? "{0}" };
			Add(it);
			return it;
		}
		/// <summary>
		/// Same UpDownItem type as the decimal version; Integer = true marks it as stepping whole
		/// numbers.
		/// </summary>
		public UpDownItem AddLongUpDown(string groupName, string section, string name, string displayName, long value, long? defValue, long min, long max, long step, string format = null)
		{
			UpDownItem it = new UpDownItem() { GroupName = groupName, Section = section,
				Name = name, DisplayName = displayName, Integer = true, Value = value, DefaultValue = defValue, Min = min, Max = max, Step = step , Format = format ?? "{0}" };
			Add(it);
			return it;
		}

		/// <summary>
		/// Stores the selected enum's name as SelectedText and each value's number as a string,
		/// with Format "int". For example, enum {A = 1, B = 5} gives ListNames "A","B" and
		/// ListValues "1","5". The cast (int)(object)v unboxes, so T must have int as its
		/// underlying type; any other underlying type throws InvalidCastException. A null
		/// defaultValue gives DefaultText "" rather than null.
		/// </summary>
		public ListTextItem AddEnum<T>(string groupName, string section, string name, string displayName, T selectedValue, T? defaultValue, List<T> values = null) where T : struct, Enum
		{
			ListTextItem it = new ListTextItem() { GroupName = groupName, Section = section, Name = name, DisplayName = displayName, Format = "int", SelectedText= selectedValue.ToString(), DefaultText = defaultValue?.ToString() ?? "" };

			// A given values list limits the choices to that subset, in the caller's order;
			// otherwise every value returned by Enum.GetValues is offered.
			if (values != null)
			{
				foreach (var v in values)
				{
					it.ListNames.Add(v.ToString());
					it.ListValues.Add(((int)(object)v).ToString());
				}

			}
			else
			{
				foreach (var v in Enum.GetValues(typeof(T)))
				{
					it.ListNames.Add(v.ToString());
					it.ListValues.Add(((int)(object)v).ToString());
				}
			}

			Add(it);
			return it;
		}

		/// <summary>
		/// Both dictionaries are keyed by the display text (Item2) and map to the int id (Item1),
		/// so two choices with the same text collapse and the later one wins. selectedItems must
		/// not be null, because Contains is called on it for every choice.
		/// </summary>
		public ListTextMultiSelectItem AddListBoxMultiSelect(string groupName, string section, string name, string displayName, 
			in List<int> selectedItems, in List<int> defaultSelectedItems,
			in List<System.Tuple<int, string>> choices, bool sort = false        
			)
		{
			ListTextMultiSelectItem it = new ListTextMultiSelectItem() { GroupName = groupName, Section = section, Name = name, DisplayName = displayName, Format = "int",
				ListText = new Dictionary<string, object>(), ListSelectedText = new Dictionary<string, object>() }; 


			IEnumerable<System.Tuple<int, string>> x = choices;

			// Sorting by display text with the default string comparer only changes the order in
			// which keys go into the dictionaries.
			if (sort)
				x = from d in choices
					orderby d.Item2
					select d;

			foreach (var item in x)
			{
				it.ListText[item.Item2] = item.Item1;
				if (selectedItems.Contains(item.Item1))
					it.ListSelectedText[item.Item2] = item.Item1;

				// ListDefaultSelectedText is created only inside the loop, so it stays null when
				// defaultSelectedItems is null and also when choices is empty.
				if (defaultSelectedItems != null)
				{ 
					if(it.ListDefaultSelectedText == null)
						it.ListDefaultSelectedText = new Dictionary<string, object>();
					if (defaultSelectedItems.Contains(item.Item1))
						it.ListDefaultSelectedText[item.Item2] = item.Item1;
				}
			}

			Add(it);
			return it;
		}

		/// <summary>
		/// Keys are the enum names; values are the boxed enum values, except when choices is null,
		/// where each key and value is the name string taken from Enum.GetNames. Format is passed
		/// through as given and may be null. selectedItems must not be null.
		/// </summary>
		public ListTextMultiSelectItem AddEnumMultiSelect<T>(string groupName, string section, string name, string displayName,
			in List<T> selectedItems,in List<T> defaultSelectedItems,
			in List<T> choices = null, string format = null, bool sort = false) where T : Enum
		{
			ListTextMultiSelectItem ms = new ListTextMultiSelectItem()
			{
				GroupName = groupName, Section = section, Name = name, DisplayName = displayName, Format = format,
				ListText = new Dictionary<string, object>(),
				ListSelectedText = new Dictionary<string, object>()
			};

			// The order depends on where the choices come from. Enum values sort by their
			// underlying number, while names from Enum.GetNames sort alphabetically. For enum {Zed
			// = 0, Alpha = 1}, sorting a given choices list yields Zed, Alpha, but sorting with
			// choices null yields Alpha, Zed.
			if (sort)
			{
				var q = from d in selectedItems
						orderby d
						select d;

				q.ToList().ForEach(e => ms.ListSelectedText[e.ToString()] = e);

				if (choices != null)
				{
					var r = from d in choices
							orderby d
							select d;
					r.ToList().ForEach(e => ms.ListText[e.ToString()] = e);
				}
				else
				{
					var r = from d in Enum.GetNames(typeof(T))
							orderby d
							select d;
					r.ToList().ForEach(e => ms.ListText[e.ToString()] = e);
				}
			}
			else
			{
				selectedItems.ForEach(e => ms.ListSelectedText[e.ToString()] = e);

				if (choices != null)
				{
					choices.ForEach(e => ms.ListText[e.ToString()] = e);
				}
				else
				{
					var r = from d in Enum.GetNames(typeof(T))
							select d;
					r.ToList().ForEach(e => ms.ListText[e.ToString()] = e);
				}
			}

			// Unlike AddListBoxMultiSelect, the default dictionary is created whenever a default
			// list is given, even when that list is empty.
			if (defaultSelectedItems != null)
			{
				ms.ListDefaultSelectedText = new Dictionary<string, object>();
				defaultSelectedItems.ForEach(e => ms.ListDefaultSelectedText[e.ToString()] = e);
			}
			Add(ms);
			return ms;
		}

		/// <summary>
		/// Each choice is a (label, value) pair. Labels starting with "---" become plain Separator
		/// controls, and labels starting with "n--" become separators that show the rest of the
		/// label. The value is added in every case so that ListNames and ListValues stay
		/// index-aligned. A null defaultValue leaves DefaultText null.
		/// </summary>
		public ListTextItem AddListBox(string groupName, string section, string name, string displayName, int selectedValue, int? defaultValue, List<System.Tuple<string, int>> choices)
		{
			ListTextItem it = new ListTextItem() { GroupName = groupName, Section = section, Name = name, DisplayName = displayName, Format = "int", SelectedText = selectedValue.ToString(), DefaultText = defaultValue?.ToString() };

			if (!choices.IsNullOrEmpty())
			{
				foreach (var item in choices)
				{
					if (item.Item1.StartsWith("---"))
					{
						it.ListNames.Add(new Separator());
						it.ListValues.Add(item.Item2.ToString());
					}
					else if (item.Item1.StartsWith("n--"))
					{
						// Substring(3) drops the marker, so "n--Advanced" shows "Advanced" between
						// two rules.
						it.ListNames.Add(new Separator() { Template = GetNamedSeparatorTemplate(item.Item1.Substring(3)) });
						it.ListValues.Add(item.Item2.ToString());
					}
					else
					{
						it.ListNames.Add(item.Item1);
						it.ListValues.Add(item.Item2.ToString());
					}
				}
			}
			// Runs only once both parallel lists are complete; with null or empty choices it sees
			// two empty lists.
			it.FillTextByValue();
			Add(it);
			return it;
		}
	
		/// <summary>
		/// String-valued variant: same separator handling as the int overload, but Format is
		/// "string" and the values are kept as given.
		/// </summary>
		public ListTextItem AddListBox(string groupName, string section, string name, string displayName, string value, string defaultValue, List<System.Tuple<string, string>> choices)
		{
			ListTextItem it = new ListTextItem() { GroupName = groupName, Section = section, Name = name, DisplayName = displayName, Format = "string", SelectedText = value, DefaultText = defaultValue };

			if (!choices.IsNullOrEmpty())
			{
				foreach (var item in choices)
				{
					if (item.Item1.StartsWith("---"))
					{
						it.ListNames.Add(new Separator());
						it.ListValues.Add(item.Item2.ToString());
					}
					else if (item.Item1.StartsWith("n--"))
					{
						it.ListNames.Add(new Separator() { Template = GetNamedSeparatorTemplate(item.Item1.Substring(3)) });
						it.ListValues.Add(item.Item2.ToString());
					}
					else
					{
						it.ListNames.Add(item.Item1);
						it.ListValues.Add(item.Item2.ToString());
					}
				}
			}
			it.FillTextByValue();
			Add(it);
			return it;
		}

		/// <summary>
		/// Each string serves as both label and value, so separator entries keep their full marker
		/// text, such as "n--Advanced", as their value.
		/// </summary>
		public ListTextItem AddListBox(string groupName, string section, string name, string displayName, string value, string defaultValue, List<string> choices)
		{
			ListTextItem it = new ListTextItem() { GroupName = groupName, Section = section, Name = name, DisplayName = displayName, Format = "string", SelectedText = value, DefaultText = defaultValue };

			if (!choices.IsNullOrEmpty())
			{
				foreach (var item in choices)
				{
					if (item.StartsWith("---"))
					{
						it.ListNames.Add( new Separator() );
						it.ListValues.Add(item);
					}
					else if (item.StartsWith("n--"))
					{
						it.ListNames.Add(new Separator() { Template = GetNamedSeparatorTemplate(item.Substring(3)) });
						it.ListValues.Add(item.ToString());
					}
					else
					{
						it.ListNames.Add(item);
						it.ListValues.Add(item);
					}
				}
			}
			it.FillTextByValue();
			Add(it);
			return it;
		}
		/// <summary>
		/// Only labels starting with "---" are dropped here, and no separator is added; "n--" gets
		/// no special handling. choices must not be null. Item3 sets whether each entry is enabled.
		/// The item is appended but not returned.
		/// </summary>
		public void AddListBoxWithCheckBox(string groupName, string section, string name, string displayName, int selectedValue, int defaultValue, List<System.Tuple<string, int, bool>> choices, string boolText, bool boolValue, bool? defaultBoolValue)
		{
			ListBoxWithCheckBoxItem li = new ListBoxWithCheckBoxItem() { GroupName = groupName, Section = section, Name = name, DisplayName = displayName, Format = "int", SelectedText = selectedValue.ToString(), DefaultText = defaultValue.ToString(), Condition = boolValue, DefaultCondition = defaultBoolValue, ConditionText = boolText };

			foreach (var item in choices)
			{
				if (!item.Item1.StartsWith("---"))
					li.List.Add(new LBWCBX_DataItem() { Name = item.Item1, Value = item.Item2.ToString() , Enabled = item.Item3});
			}

			// Converts the selected and default numbers into the matching entry's label; for
			// ("Low",1) and ("High",2) with selectedValue 2, SelectedText becomes "High". When no
			// entry matches, the text stays the number string.
			var j = li.List.FindIndex(x => (x.Value != null && x.Value == li.SelectedText));
			if (j != -1)
				li.SelectedText = (string)li.List[j].Name;
			j = li.List.FindIndex(x => (x.Value != null && x.Value == li.DefaultText));
			if (j != -1)
				li.DefaultText = (string)li.List[j].Name;

			Add(li);
		}


		public SelfModifyingListTextItem AddSelfModifyingListBox(string groupName, string section, string name, string displayName, Action<SelfModifyingListTextItem> onFillList, Func<object, SelfModifyingListTextItem, bool> onItemSelected, Action<IniFile, SelfModifyingListTextItem> onSave, Func<object, string> getDisplayValue)
		{
			// Stores all four callbacks on the item, so its list contents, selection handling,
			// saving and display text come from the caller.
			SelfModifyingListTextItem it = new SelfModifyingListTextItem() { GroupName = groupName, Section = section, Name = name, DisplayName = displayName, OnFillList = onFillList, OnItemSelected=onItemSelected,OnSave=onSave, GetDisplayValue=getDisplayValue };

			// The fill callback runs at once with the new item, before the item is added to this
			// list; a null onFillList throws NullReferenceException.
			it.OnFillList(it);

			Add(it);
			return it;
		}

		public void AddStringListMixedWithComboBox(string groupName, string section, string name, string displayName, string firstColumnHeader, string secondColumnHeader, List<System.Tuple<string, string>> values, List<System.Tuple<string, string>> defaultValues, List<string> choices)
		{
			// String variant: the pairs and choices are stored as given, with no mapping, and
			// Format is "string".
			Add(new StringListMixedWithComboBoxItem() { GroupName = groupName, Section = section, Name = name, DisplayName = displayName, Format = "string", FirstColumnHeader = firstColumnHeader, SecondColumnHeader = secondColumnHeader, Values=values, DefaultValues=defaultValues, Choices=choices });
		}
		/// <summary>
		/// Turns each int in the value pairs into the label of the first choice with that int. For
		/// choices ("Red",1),("Blue",2) and values ("a",2),("b",9), Values becomes [("a","Blue")];
		/// pairs whose int matches no choice are dropped. strIntPairs keeps the original pairs.
		/// values must not be null.
		/// </summary>
		public StringListMixedWithComboBoxItem AddStringListMixedWithComboBox(string groupName, string section, string name, string displayName, string firstColumnHeader, string secondColumnHeader, List<System.Tuple<string, int>> values, List<System.Tuple<string, int>> defaultValues, List<System.Tuple<string, int>> choices)
		{
			StringListMixedWithComboBoxItem it = new StringListMixedWithComboBoxItem()
			{
				GroupName = groupName,
				Section = section,
				Name = name,
				DisplayName = displayName,
				Format = "int",
				FirstColumnHeader = firstColumnHeader,
				SecondColumnHeader = secondColumnHeader,
				strIntPairs = choices
			};

			it.Values = new List<System.Tuple<string, string>>();
			foreach (var v in values)
			{
				var ip = choices.Find(x => x.Item2 == v.Item2);
				if (ip != null)
					it.Values.Add(new System.Tuple<string, string>(v.Item1, ip.Item1));
			}
			// DefaultValues stays null when no defaults are passed, and is built with the same
			// mapping otherwise.
			if (defaultValues != null)
			{
				it.DefaultValues = new List<System.Tuple<string, string>>();
				foreach (var v in defaultValues)
				{
					var ip = choices.Find(x => x.Item2 == v.Item2);
					if (ip != null)
						it.DefaultValues.Add(new System.Tuple<string, string>(v.Item1, ip.Item1));
				}
			}

			// The combo box offers the choice labels in the caller's order.
			it.Choices = new List<string>();
			choices.ForEach(x => it.Choices.Add(x.Item1));
			Add(it);
			return it;
		}


		/// <summary>
		/// The flag sets whether the item's default radio button is shown or collapsed.
		/// </summary>
		public PaperSizeItem AddPaperSizePicker(string groupName, string section, string name, string displayName, Paper.PageSize paperSize, Paper.PageSize defaultPaperSize, Measurement.LengthUnit unit, bool showRadioBtn_Defalut = true)
		{
			PaperSizeItem it = new PaperSizeItem()
			{
				GroupName = groupName,
				Section = section,
				Name = name,
				DisplayName = displayName,
				PaperSize = paperSize,
				DefaultPaperSize = defaultPaperSize,
				Unit = unit,
				DefaultRbtVisibility = showRadioBtn_Defalut ? Visibility.Visible : Visibility.Collapsed,
			};
			Add(it);
			return it;
		}

		public MarginItem AddMarginsPicker(string groupName, string section, string name, string displayName, decimal left, decimal top, decimal right, decimal bottom, Tp_Margins defaultMargins)
		{
			MarginItem it = new MarginItem() { GroupName = groupName, Section = section, Name = name, DisplayName = displayName, Left = left, Top = top, Right = right, Bottom = bottom, DefaultMargins= defaultMargins };
			Add(it);
			return it;
		}

		public FontPickerItem AddFontPicker(string groupName, string section, string name, string displayName, string fontFamily, decimal fontSize, bool bold, bool italic, bool underline, uint color, Tp_Font defaultFont, CharacterSet charSet = CharacterSet.DEFAULT_CHARSET)
		{
			// The uint color goes through the ToColor extension into a SolidColorBrush; the
			// charset defaults to DEFAULT_CHARSET.
			FontPickerItem it = new FontPickerItem() { GroupName = groupName, Section = section, Name = name, DisplayName = displayName,
				Family = fontFamily, Size = fontSize, Bold = bold, Italic = italic, Underline = underline, TextColor = new System.Windows.Media.SolidColorBrush(color.ToColor()),
				DefaultFont = defaultFont,											
				Charset = charSet
			};
			Add(it);
			return it;
		}

		public RecurseSubfoldersItem AddRecurseSubfoldersPicker(string groupName, string section, string name, string displayName, bool recurseSubfolders, string en_SubfolderExcludeMasks, List<string> subfolderExcludeMasks, Tp_RecurseSubfolders defaultValue)
		{
			// The exclude masks are joined into one newline-separated text by List2Text, so the
			// item edits them as multi-line text.
			RecurseSubfoldersItem it = new RecurseSubfoldersItem() { GroupName = groupName, Section = section, Name = name, DisplayName = displayName, RecurseSubfolders = recurseSubfolders, en_SubfolderExcludeMasks = en_SubfolderExcludeMasks, SubfolderExcludeMasks = List2Text(in subfolderExcludeMasks), DefaultValue= defaultValue };
			it.SaveDefaultValueToo = false;
			Add(it);
			return it;
		}

		public PageRangeListItem AddPageRangePicker(string groupName, string section, string name, string displayName, string pageRangeText, string pageRangeDefaultText)
		{
			PageRangeListItem it = new PageRangeListItem() { GroupName = groupName, Section = section, Name = name, DisplayName = displayName, Text=pageRangeText, DefaultText= pageRangeDefaultText };
			Add(it);
			return it;
		}

		public PasswordEditItem AddPasswordEdit(string groupName, string section, string name, string displayName, string psw, string defaultPassword = null)
		{
			PasswordEditItem it = new PasswordEditItem() { GroupName = groupName, Section = section, Name = name, DisplayName = displayName, Value= psw, DefaultValue= defaultPassword };
			Add(it);
			return it;
		}

		public PasswordStringListItem AddPasswordListPicker(string groupName, string section, string name, string displayName, List<string> pswList, List<string> defaultPswList)
		{
			// The current and default password lists are each joined into newline-separated text.
			PasswordStringListItem it = new PasswordStringListItem() { GroupName = groupName, Section = section, Name = name, DisplayName = displayName,
					Text = List2Text(in pswList), DefaultText = List2Text(in defaultPswList)
				};
			Add(it);
			return it;
		}

		/// <summary>
		/// Joins strList into newline text and sets saveAsStringList, while defaultText is taken as
		/// text already; AddPlainTextEditorPicker below keeps a single text and sets
		/// saveAsStringList to false.
		/// </summary>
		public EditableStringListItem AddTextEditorPicker(string groupName, string section, string name, string displayName, List<string> strList, string defaultText = null, bool alternateColor = false)
		{
			EditableStringListItem it = new EditableStringListItem() { GroupName = groupName , Section = section , Name = name , DisplayName = displayName ,
					Text = List2Text(in strList), DefaultText = defaultText, saveAsStringList = true, AlternateColor = alternateColor

				};
			Add(it);
			return it;
		}
		public EditableStringListItem AddPlainTextEditorPicker(string groupName, string section, string name, string displayName, string text, string defaultText = null)
		{
			EditableStringListItem it = new EditableStringListItem()
			{
				GroupName = groupName,
				Section = section,
				Name = name,
				DisplayName = displayName,
				Text = text,
				DefaultText = defaultText,
				saveAsStringList = false,

			};
			Add(it);
			return it;
		}
		/// <summary>
		/// Returns nothing. A null or omitted strList becomes "", and empty entries after the first
		/// are shown as two double quotes.
		/// </summary>
		public void AddQuotedTextEditorPicker(string groupName, string section, string name, string displayName, List<string> strList = null, string defaultText = null)
		{
			
			EditableQuotedStringListItem it = new EditableQuotedStringListItem() { GroupName = groupName, Section = section, Name = name, DisplayName = displayName,
					Text = List2QuotedText(in strList), DefaultText = defaultText
				};
			Add(it);
		}

		public FolderStringListItem AddFolderListPicker(string groupName, string section, string name, string displayName, List<string> strList, string defaultText = null)
		{
			FolderStringListItem it = new FolderStringListItem()
			{
				GroupName = groupName,
				Section = section,
				Name = name,
				DisplayName = displayName,
				Text = List2Text(in strList),
				DefaultText = defaultText
			};
			Add(it);
			return it;
		}

		/// <summary>
		/// The path-macro expansion function is stored on the item as ExpandPathMacros;
		/// AddFilePicker below does the same, but its expansion function and default are optional.
		/// </summary>
		public FolderEditItem AddFolderPicker(string groupName, string section, string name, string displayName, string folder, string defaultFolder, Func<string, string> expansPathMacros)
		{
			FolderEditItem it = new FolderEditItem() { GroupName = groupName, Section = section, Name = name, DisplayName = displayName,
				Value = folder, DefaultValue = defaultFolder,
				ExpandPathMacros = expansPathMacros,
				
			};
			Add(it);
			return it;
		}

		public FileEditItem AddFilePicker(string groupName, string section, string name, string displayName, string folder, string defaultFolder = null, Func<string, string> expansPathMacros = null)
		{
			FileEditItem it = new FileEditItem()
			{
				GroupName = groupName,
				Section = section,
				Name = name,
				DisplayName = displayName,
				Value = folder,
				DefaultValue = defaultFolder,
				ExpandPathMacros = expansPathMacros
			};
			Add(it);
			return it;
		}
		/// <summary>
		/// lst must not be null, because Enumerable.ToList throws ArgumentNullException on a null
		/// source.
		/// </summary>
		public MacrosEditItem AddMacrosPicker(string groupName, string section, string name, string displayName, string macrosString, string defValue, System.Tuple<string, object>[] lst)
		{
			MacrosEditItem it = new MacrosEditItem() { GroupName = groupName, Section = section, Name = name, DisplayName = displayName, Value = macrosString, DefaultValue = defValue, MacrosList = lst.ToList() };
			Add(it);
			return it;
		}
		/// <summary>
		/// Each flag shows or collapses the days part or the time part; the item is appended but
		/// not returned.
		/// </summary>
		public void AddTimeSpanPicker(string groupName, string section, string name, string displayName, TimeSpan time, TimeSpan? defaultTime, bool daysVisible, bool timeVisible)
		{
			Add(new TimeSpanItem()
			{
				GroupName = groupName,
				Section = section,
				Name = name,
				DisplayName = displayName,
				SelectedTime = time,
				DefaultTime = defaultTime,
				DaysVisibility = daysVisible ? Visibility.Visible : Visibility.Collapsed,
				TimeVisibility = timeVisible ? Visibility.Visible : Visibility.Collapsed
			});
		}

		public ColorItem AddColorPicker(string groupName, string section, string name, string displayName, uint color, uint? defaultColor)
		{
			// Format "uint" records the input width; a null default stays a null Color rather than
			// a converted value.
			ColorItem it = new ColorItem() {GroupName = groupName, Section = section, Name = name, DisplayName = displayName, SelectedColor = color.ToColor(), DefaultColor = defaultColor == null ? (Color?)null : defaultColor.Value.ToColor(), Format = "uint"};
			Add(it);
			return it;
		}
		/// <summary>
		/// The 64-bit color is first narrowed with RGBA64_2_RGBA32 and then converted; Format
		/// "ulong" records that the setting is 64-bit.
		/// </summary>
		public ColorItem AddColorPicker(string groupName, string section, string name, string displayName, ulong color, ulong? defaultColor)
		{
			ColorItem it = new ColorItem() { GroupName = groupName, Section = section, Name = name, DisplayName = displayName, SelectedColor = RGBA64_2_RGBA32(color).ToColor(), DefaultColor = null , Format = "ulong" };
			if(defaultColor != null)
				it.DefaultColor = RGBA64_2_RGBA32(defaultColor.Value).ToColor();
			Add(it);
			return it;
		}

		public ImageWatermarkPickerItem AddImageWatermarkPicker(string groupName, string section, string name, string displayName, Tp_ImageWatermark iw)
		{
			// Unlike most Add methods, the display name goes through T._ before it is stored. Init
			// fills the item from the watermark before it is appended; no default is set.
			ImageWatermarkPickerItem it = new ImageWatermarkPickerItem() { GroupName = groupName, Section = section, Name = name, DisplayName =  T._(displayName) };

			it.Init(iw);

			Add(it);
			return it;
		}

		public TextWatermarkPickerItem AddTextWatermarkPicker(string groupName, string section, string name, string displayName, Tp_TextWatermark ptw, Tp_TextWatermark defaultWatermark)
		{
			// Same pattern as the image watermark, with the default watermark stored alongside.
			TextWatermarkPickerItem it = new TextWatermarkPickerItem() { GroupName = groupName, Section = section, Name = name, DisplayName = T._(displayName), DefaultWatermark= defaultWatermark};

			it.Init(ptw);

			Add(it);
			return it;
		}

		public CustomDialogPickerItem AddCustomDialogPicker(string groupName, string section, string name, string displayName, CustomDialogData data)
		{
			CustomDialogPickerItem it = new CustomDialogPickerItem(data) { GroupName = groupName, Section = section, Name = name, DisplayName = displayName };

			Add(it);
			return it;
		}

		public void AddReadOnlyItem(string groupName, string section, string name, string displayName, string text, IniFile.IniKey entry)
		{
			// Keeps the original IniKey entry next to the display text; the item is appended but
			// not returned.
			ReadOnlyEntryItem it = new ReadOnlyEntryItem() { GroupName = groupName, Section = section, Name = name, DisplayName = displayName, Text = text, Entry = entry };
			Add(it);
		}


		public void AddListBoxFillPicker<T>(string groupName, string section, string name, string displayName, List<string> selected, List<System.Tuple<string, T>> choices)
		{
		}
		/// <summary>
		/// Nests a whole PropertyItemList as one item, together with the IniFile result and a
		/// function that builds a title from an IniFile.
		/// </summary>
		public PropertyGridListItem AddSubGrid(string groupName, string section, string name, string displayName, PropertyItemList subGrid, IniFile result, Func<IniFile, string> makeTitle)
		{
			PropertyGridListItem it = new PropertyGridListItem()
			{
				GroupName = groupName,
				Section = section,
				Name = name,
				DisplayName = displayName,
				SubGrid = subGrid,
				Result = result,
				MakeTitle = makeTitle
			};
			Add(it);
			return it;
		}
		/// <summary>
		/// Records the current Count as the start index. A second call before End_SubGroup
		/// overwrites it, so sub-groups cannot be nested.
		/// </summary>
		public void Begin_SubGroup(string groupName,string subGroupName) 
		{
			beg = this.Count;
			_groupName= groupName;
			_subGroupName= subGroupName;
		}
		/// <summary>
		/// Restamps every item from the recorded start to the end, overriding any group name given
		/// to the Add calls. For example, with Count 4 at Begin and three items added, indices 4 to
		/// 6 get the names. If items were removed so that Count is at or below the start, nothing
		/// changes.
		/// </summary>
		public void End_SubGroup()
		{
			//must be called after Begin_SubGroup
			for (int i = beg; i < this.Count; i++)
			{
				this[i].GroupName = _groupName;
				this[i].SubGroup1 = _subGroupName;
			}
		}
		
		/// <summary>
		/// Builds plain items with no group or display name. It returns null for a null or empty
		/// file, or when the file reports no sections. Sections come in the file's order; keys
		/// within a section are sorted by name with the default string comparer. A key is skipped
		/// when its value or its key object is null.
		/// </summary>
		public static List<ItemBase> FromIniFile(IniFile rhs)
		{
			if (rhs == null || rhs.IsEmpty()) return null;

			List<string> sections = rhs.GetSectionNames();
			if (sections == null)
				return null;

			List<ItemBase> list = new List<ItemBase>();

			foreach (var s in sections)
			{
				var names = rhs.GetKeyNames(s);
				if (names != null)
				{
					var _names = (from n in names
								  orderby n
							select n).ToList();
					foreach (var n in _names)
					{
						object v = rhs.GetObject(s, n);
						IniFile.IniKey t = rhs.GetKey(s, n);
						if (v != null && t != null)
						{
							// Chooses by the lowercased runtime type name, so an Int32 value gives
							// "int32" and becomes a LongItem. Types not listed, such as byte,
							// become a NonEditableItem.
							switch (v.GetType().Name.ToLowerInvariant())
							{
							case "string":
								// Only single-valued keys get an editable item; a key holding
								// several values is kept whole in a NonEditableItem.
								if (t.Values.Count == 1)					
									list.Add(new StringItem() { Section = s, Name = n, Text = (string)v });
								else
									list.Add(new NonEditableItem() { Section = s, Name = n, Entry = t });
								break;
							case "boolean":
								if (t.Values.Count == 1)
									list.Add(new BoolItem() { Section = s, Name = n, Condition = (bool)v });
								else
									list.Add(new NonEditableItem() { Section = s, Name = n, Entry = t });
								break;
							case "uint16":
							case "uint32":
							case "uint64":
							case "char":
							case "int16":
							case "int32":
							case "int64":
								// Convert.ToInt64 turns a char into its code point and throws
								// OverflowException for a UInt64 above long.MaxValue.
								if (t.Values.Count == 1)
									list.Add(new LongItem() { Section = s, Name = n, Value = Convert.ToInt64(v) });
								else
									list.Add(new NonEditableItem() { Section = s, Name = n, Entry = t });
								break;
							case "single":
							case "double":
							case "decimal":
								// Convert.ToDecimal throws OverflowException for NaN, infinity or
								// values outside the decimal range.
								if (t.Values.Count == 1)
									list.Add(new DecimalItem() { Section = s, Name = n, Value = Convert.ToDecimal(v) });
								else
									list.Add(new NonEditableItem() { Section = s, Name = n, Entry = t });
								break;
							default:
								list.Add(new NonEditableItem() { Section = s, Name = n, Entry = t });
								break;
							}
						}

					}
				}
			}
			return list;
		}

		/// <summary>
		/// Joins the entries with "\n" between them. A null or empty list, or a null or empty first
		/// entry, gives "" whatever the later entries hold.
		/// </summary>
		private static string List2Text(in List<string> strList)
		{
			if (strList.IsNullOrEmpty() || strList[0].IsNullOrEmpty())
				return "";

			StringBuilder sb = new StringBuilder();

			foreach (var s in strList)
			{
				if (s != strList.First())
					sb.Append("\n");
				sb.Append(s);
			}
			return sb.ToString();
		}
		/// <summary>
		/// Same joining as List2Text, but null or empty entries after the first are written as two
		/// double quotes so they stay visible as lines; ["a","","b"] gives a, "" and b on three
		/// lines.
		/// </summary>
		public static string List2QuotedText(in List<string> strList)
		{
			if (strList.IsNullOrEmpty() || strList[0].IsNullOrEmpty())
				return "";

			StringBuilder sb = new StringBuilder();

			foreach (var s in strList)
			{
				if (s != strList.First())
					sb.Append("\n");
				if(s.IsNullOrEmpty())
					sb.Append("\"\"");
				else
					sb.Append(s);
			}
			return sb.ToString();
		}


		/// <summary>
		/// Parses a XAML template on each call: a three-column grid with a rule on each side and
		/// the label in the auto-width middle column, so the text sits between two lines.
		/// SecurityElement.Escape encodes &amp;, &lt;, &gt;, quotes and apostrophes in the label so
		/// that they cannot break the XAML markup.
		/// </summary>
		private ControlTemplate GetNamedSeparatorTemplate(string text)
		{
			var newTemplate = (ControlTemplate)XamlReader.Parse("<ControlTemplate xmlns='http://schemas.microsoft.com/winfx/2006/xaml/presentation' TargetType=\"Separator\">" +
				"<Grid>" +
				"<Grid.ColumnDefinitions>" +
					   "<ColumnDefinition/>" +
					   "<ColumnDefinition Width=\"Auto\"/>" +
					   "<ColumnDefinition/>" +
				   "</Grid.ColumnDefinitions>" +
					 "<Separator Grid.Column=\"0\"/>" +
					"<TextBlock Grid.Column=\"1\" Text=\"" + System.Security.SecurityElement.Escape(text) + "\" VerticalAlignment=\"Center\" Margin=\"5,0,5,0\"/>" +
					"<Separator Grid.Column=\"2\"/>" +
				"</Grid>" +
			"</ControlTemplate>");
			return newTemplate;
		}
		/// <summary>
		/// Distinct keeps the first item for each Section and Name pair, in order. The list is then
		/// refilled in place, so existing references to this list stay valid.
		/// </summary>
		public void RemoveDuplicates()
		{
			List<ItemBase> result = this.Distinct(new ItemBase_Comparer()).ToList();
			Clear();
			AddRange(result);
		}
		private class ItemBase_Comparer : IEqualityComparer<ItemBase>
		{
			// Items are equal if their names and sections are equal.
			public bool Equals(ItemBase x, ItemBase y)
			{
				return x.Name == y.Name && x.Section == y.Section;
			}

			// If Equals() returns true for a pair of objects 
			// then GetHashCode() must return the same value for these objects.

			public int GetHashCode(ItemBase i)
			{
				//Get hash code for the Name field if it is not null.
				return i?.Name == null ? i.DisplayName.GetHashCode() : i.Name.GetHashCode();
			}

		}

		/// <summary>
		/// The first match is only noted inside the loop and removed after it, because removing
		/// from a List&lt;T&gt; during foreach makes the next step throw InvalidOperationException.
		/// </summary>
		public void RemoveItem(string section, string name)
		{
			ItemBase itemToRemove = null;
			foreach (var item in this)
			{
				if (item.Section == section && item.Name == name)
				{
					itemToRemove = item;
					break;
				}
			}
			if (itemToRemove != null)
				Remove(itemToRemove);
		}

		/// <summary>
		/// Returns the first item whose Section and Name both match, or null when there is none.
		/// </summary>
		public ItemBase TryGetItem(string section, string name)
		{
			ItemBase itemToFind = null;
			foreach (var item in this)
			{
				if (item.Section == section && item.Name == name)
				{
					itemToFind = item;
					break;
				}
			}
			return itemToFind;
		}

		/// <summary>
		/// Replaces only the first match and keeps its position; newItem's own Section and Name are
		/// not checked.
		/// </summary>
		public bool TryReplaceItem(string section, string name, ItemBase newItem)
		{
			for (int i = 0; i < Count; i++)
			{
				if (this[i].Section == section && this[i].Name == name)
				{
					this[i] = newItem;
					return true;
				}
			}
			return false;
		}

		/// <summary>
		/// Moves an item so that it sits right after another item. It does nothing and returns
		/// false when either item is missing or both are the same item.
		/// </summary>
		public bool TryMoveItem(ItemBase movableItem, ItemBase insertAfterItem)
		{
			int insertAfter = IndexOf(insertAfterItem);
			int movable = IndexOf(movableItem);
			if (insertAfter != -1 && movable != -1 && insertAfter != movable)
			{
				this.RemoveAt(movable);
				//try refresh position
				insertAfter = IndexOf(insertAfterItem);
				this.Insert(insertAfter + 1, movableItem);
				return true;
			}
			return false;
		}

		/// <summary>
		/// Removes only the first item with that group and name. The break right after Remove stops
		/// the foreach before its next step, which would otherwise throw.
		/// </summary>
		public void RemoveItemByGroupName(string groupName, string name)
		{
			foreach (var item in this)
			{
				if (item.GroupName == groupName && item.Name == name)
				{
					Remove(item);
					break;
				}
			}
		}

		/// <summary>
		/// After each RemoveAt, the bound is reread and j is stepped back so that the element
		/// shifted into slot j is checked too. For groups [A,A,B], removing A deletes index 0 twice
		/// and keeps B.
		/// </summary>
		public void RemoveGroups(params string[] groupName)
		{
			for (int i = Count, j = 0; j < i; j++)
			{
				if (groupName.Contains(this[j].GroupName))
				{
					RemoveAt(j);
					i = Count;
					j--;
				}
			}
		}
	}
}
