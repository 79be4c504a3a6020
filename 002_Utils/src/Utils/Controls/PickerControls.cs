/*
 * Settings panels built in code, each a PickerPanelBase subclass that keeps its data in public
 * fields or properties and shows it as rows of a label and an editor. UpdateData drives the round
 * trip. Save snapshots the data and fills the editors, Restore puts the snapshot back and refills
 * them, and GetFromControls parses the editors into the data. Title sums the data up, and
 * TitleFontWeight turns bold when the subclass reports it differs from its default. Text that
 * fails to parse keeps the current value, and several numbers are clamped to a floor.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows;
using System.Windows.Controls;
using TaskProcessor.Communicator;
using Utils.Localization;

namespace Utils.Controls
{
	/// <summary>
	/// A settings panel built in code: rows of a label and an editor. UpdateData keeps a copy of
	/// the data when the panel is filled (Save), puts it back on Cancel (Restore) and reads the
	/// editors on OK (GetFromControls).
	/// </summary>
	public abstract class PickerPanelBase : CustomDialogPickerBase
	{
		/// <summary>
		/// Each AddRow call appends a row here, so rows appear top to bottom in the order the
		/// constructors add them.
		/// </summary>
		protected readonly StackPanel Panel = new StackPanel { Margin = new Thickness(8), MinWidth = 260 };
		/// <summary>
		/// Set only by Save, so a Restore that comes before any Save skips RestoreFrom and just
		/// refills the editors from the current data.
		/// </summary>
		object saved;

		protected PickerPanelBase() { Content = Panel; }

		/// <summary>A copy of the data.</summary>
		protected abstract object Snapshot();
		/// <summary>The data from a copy Snapshot made.</summary>
		protected abstract void RestoreFrom(object copy);
		protected abstract void ToControls();
		protected abstract void FromControls();
		/// <summary>Whether the data differs from its default; the title then shows bold.</summary>
		protected virtual bool Modified => false;

		public override FontWeight TitleFontWeight => Modified ? FontWeights.Bold : FontWeights.Normal;

		public override void UpdateData(ActualData ad)
		{
			switch (ad)
			{
				// The snapshot is taken before the editors are filled, so it holds the data as it
				// was when the panel opened. A later Restore returns to that state even after
				// GetFromControls has changed it.
				case ActualData.Save: saved = Snapshot(); ToControls(); break;
				case ActualData.Restore: if (saved != null) RestoreFrom(saved); ToControls(); break;
				// Only the data is written here; the editors are not refilled, and Title and
				// Modified read the new data.
				case ActualData.GetFromControls: FromControls(); break;
			}
		}

		/// <summary>
		/// A null label leaves the editor alone in its row. Otherwise the label is docked left with
		/// a minimum width of 120, so the editors of the rows line up, and the editor, added last,
		/// fills the rest of the DockPanel. The editor is returned so a constructor can keep it in
		/// a field.
		/// </summary>
		protected T AddRow<T>(string label, T editor) where T : FrameworkElement
		{
			var row = new DockPanel { Margin = new Thickness(0, 0, 0, 6) };
			if (label != null)
			{
				var text = new TextBlock { Text = label, MinWidth = 120, VerticalAlignment = VerticalAlignment.Center, Margin = new Thickness(0, 0, 8, 0) };
				DockPanel.SetDock(text, Dock.Left);
				row.Children.Add(text);
			}
			row.Children.Add(editor);
			Panel.Children.Add(row);
			return editor;
		}

		/// <summary>
		/// Each item's number goes into the Tag and SelectedValuePath points at Tag, so
		/// SelectedValue reads and writes that int. A value with no matching Tag leaves nothing
		/// selected, and the `is int` checks in FromControls then keep the old value.
		/// </summary>
		protected static ComboBox Choices(IEnumerable<Tuple<string, int>> items)
		{
			var cb = new ComboBox { SelectedValuePath = "Tag" };
			foreach (var i in items)
				cb.Items.Add(new ComboBoxItem { Content = i.Item1, Tag = i.Item2 });
			return cb;
		}

		/// <summary>
		/// Parses with the current culture, which ToControls also uses through ToString, so the
		/// text round-trips. Under a culture with a decimal comma, "1,5" gives 1.5. Text that fails
		/// to parse returns def, which callers pass as the current value.
		/// </summary>
		protected static decimal ToDecimal(TextBox t, decimal def)
		{
			return decimal.TryParse(t.Text, NumberStyles.Number, CultureInfo.CurrentCulture, out decimal d) ? d : def;
		}

		/// <summary>
		/// Default int parsing takes surrounding white space and a sign, so " -3 " gives -3, while
		/// "1,000" or "" fail and return def.
		/// </summary>
		protected static int ToInt(TextBox t, int def) { return int.TryParse(t.Text, out int i) ? i : def; }
	}

	/// <summary>How pages are scaled to the paper, and the zoom for ZoomLevel.</summary>
	public class ScaleMode_PickerControl : PickerPanelBase
	{
		public ScaleMode ScaleMode { get; set; } = ScaleMode.Shrink;
		public int ZoomPercent { get; set; } = 100;
		/// <summary>
		/// The default Modified compares against. Only the mode counts, so a changed zoom alone
		/// does not make the title bold.
		/// </summary>
		public ScaleMode defValue = ScaleMode.Shrink;
		readonly ComboBox mode_cbx;
		readonly TextBox zoom_txt = new TextBox();

		public ScaleMode_PickerControl()
		{
			mode_cbx = AddRow(T._("Scale mode"), Choices(LocalizedEnums.NamesOf<ScaleMode>(LocalizedEnums.GetNameOf_ScaleMode)));
			AddRow(T._("Zoom, %"), zoom_txt);
		}

		/// <summary>
		/// For ZoomLevel with ZoomPercent 150, this gives the mode's name followed by " 150%".
		/// Other modes show their name alone.
		/// </summary>
		public override string Title => LocalizedEnums.GetNameOf_ScaleMode(ScaleMode) + (ScaleMode == ScaleMode.ZoomLevel ? $" {ZoomPercent}%" : "");
		protected override bool Modified => ScaleMode != defValue;
		protected override object Snapshot() => Tuple.Create(ScaleMode, ZoomPercent);
		protected override void RestoreFrom(object copy) { var c = (Tuple<ScaleMode, int>)copy; ScaleMode = c.Item1; ZoomPercent = c.Item2; }
		protected override void ToControls() { mode_cbx.SelectedValue = (int)ScaleMode; zoom_txt.Text = ZoomPercent.ToString(); }
		protected override void FromControls()
		{
			if (mode_cbx.SelectedValue is int m) ScaleMode = (ScaleMode)m;
			// "0" or "-5" become 1, and "abc" keeps the previous zoom.
			ZoomPercent = Math.Max(1, ToInt(zoom_txt, ZoomPercent));
		}
	}

	/// <summary>Turn pages to one orientation.</summary>
	public class AutoRotatePages_PickerControl : PickerPanelBase
	{
		/// <summary>
		/// RestoreFrom copies into this object with Assign, so a reference taken to it stays
		/// current after a Restore.
		/// </summary>
		public Tp_AutoRotatePages rotData = new Tp_AutoRotatePages();
		readonly TextBox range_txt = new TextBox();
		readonly ComboBox orientation_cbx;
		readonly CheckBox clockwise_chk = new CheckBox { Content = T._("Clockwise") };

		public AutoRotatePages_PickerControl()
		{
			AddRow(T._("Page range"), range_txt);
			orientation_cbx = AddRow(T._("Orientation"), Choices(LocalizedEnums.NamesOf<PageOrientation>(LocalizedEnums.GetNameOf_PageOrientation)));
			AddRow(null, clockwise_chk);
		}

		public override string Title => LocalizedEnums.GetNameOf_PageOrientation(rotData.pageOrientation) + ", " + rotData.pageRange;
		protected override bool Modified => rotData.pageOrientation != PageOrientation.AsInDocument;
		protected override object Snapshot() => rotData.Clone();
		protected override void RestoreFrom(object copy) { rotData.Assign((Tp_AutoRotatePages)copy); }
		protected override void ToControls() { range_txt.Text = rotData.pageRange; orientation_cbx.SelectedValue = (int)rotData.pageOrientation; clockwise_chk.IsChecked = rotData.rotationClockwise; }
		protected override void FromControls()
		{
			// An empty range box is stored as "all".
			rotData.pageRange = range_txt.Text.IsNullOrEmpty() ? "all" : range_txt.Text;
			if (orientation_cbx.SelectedValue is int o) rotData.pageOrientation = (PageOrientation)o;
			rotData.rotationClockwise = clockwise_chk.IsChecked == true;
		}
	}

	/// <summary>Turn pages by an angle.</summary>
	public class RotatePages_PickerControl : PickerPanelBase
	{
		public Tp_RotatePages rotData = new Tp_RotatePages();
		readonly TextBox range_txt = new TextBox();
		readonly TextBox angle_txt = new TextBox();
		readonly CheckBox clockwise_chk = new CheckBox { Content = T._("Clockwise") };

		public RotatePages_PickerControl()
		{
			AddRow(T._("Page range"), range_txt);
			AddRow(T._("Angle"), angle_txt);
			AddRow(null, clockwise_chk);
		}

		/// <summary>
		/// Angle 0 shows "No rotation" whatever the range. Angle 90 with range "1-3" shows "90°,
		/// 1-3".
		/// </summary>
		public override string Title => rotData.angle == 0 ? T._("No rotation") : $"{rotData.angle}°, {rotData.pageRange}";
		protected override bool Modified => rotData.angle != 0;
		protected override object Snapshot() => rotData.Clone();
		/// <summary>
		/// Unlike the other panels, this replaces rotData with a new clone instead of copying into
		/// it. After a Restore, a reference to the old rotData no longer matches the panel. The
		/// snapshot itself stays unshared, so each Restore starts from the same copy.
		/// </summary>
		protected override void RestoreFrom(object copy) { rotData = ((Tp_RotatePages)copy).Clone(); }
		protected override void ToControls() { range_txt.Text = rotData.pageRange; angle_txt.Text = rotData.angle.ToString(); clockwise_chk.IsChecked = rotData.rotationClockwise; }
		protected override void FromControls()
		{
			rotData.pageRange = range_txt.Text.IsNullOrEmpty() ? "all" : range_txt.Text;
			// The angle is taken as typed, with no clamp or wrap to a range.
			rotData.angle = ToInt(angle_txt, rotData.angle);
			rotData.rotationClockwise = clockwise_chk.IsChecked == true;
		}
	}

	/// <summary>The most copies a single print job may hold (0: no limit).</summary>
	public class MaxCopiesPerJob_PickerControl : PickerPanelBase
	{
		public int Value { get; set; }
		public int DefaultValue { get; set; }
		readonly TextBox value_txt = new TextBox();

		public MaxCopiesPerJob_PickerControl() { AddRow(T._("Max copies per job (0 - no limit)"), value_txt); }

		/// <summary>
		/// Zero or negative shows "No limit". FromControls stores negatives as 0.
		/// </summary>
		public override string Title => Value <= 0 ? T._("No limit") : Value.ToString();
		protected override bool Modified => Value != DefaultValue;
		/// <summary>
		/// The int is boxed here and unboxed by RestoreFrom.
		/// </summary>
		protected override object Snapshot() => Value;
		protected override void RestoreFrom(object copy) { Value = (int)copy; }
		protected override void ToControls() { value_txt.Text = Value.ToString(); }
		protected override void FromControls() { Value = Math.Max(0, ToInt(value_txt, Value)); }
	}

	/// <summary>The response, task and task-list timeouts of the engine.</summary>
	public class Timeout_PickerControl : PickerPanelBase
	{
		public decimal Value1 { get; set; }
		public decimal Value2 { get; set; }
		public decimal Value3 { get; set; }
		public decimal DefaultValue1 { get; set; }
		public decimal DefaultValue2 { get; set; }
		public decimal DefaultValue3 { get; set; }
		bool showTaskListTimeout = true;
		/// <summary>
		/// The Parent is the DockPanel that AddRow made, so the whole row, label included, hides or
		/// shows. Value3 is still snapshotted, parsed and counted in Modified while hidden.
		/// </summary>
		public bool ShowTaskListTimeout { get { return showTaskListTimeout; } set { showTaskListTimeout = value; ((FrameworkElement)v3_txt.Parent).Visibility = value ? Visibility.Visible : Visibility.Collapsed; } }
		readonly TextBox v1_txt = new TextBox(), v2_txt = new TextBox(), v3_txt = new TextBox();

		public Timeout_PickerControl()
		{
			AddRow(T._("Response timeout"), v1_txt);
			AddRow(T._("Task timeout"), v2_txt);
			AddRow(T._("Task list timeout"), v3_txt);
		}

		/// <summary>
		/// Values print with the current culture, for example "30, 60, 120", or only the first two
		/// when the third row is hidden.
		/// </summary>
		public override string Title => ShowTaskListTimeout ? $"{Value1}, {Value2}, {Value3}" : $"{Value1}, {Value2}";
		protected override bool Modified => Value1 != DefaultValue1 || Value2 != DefaultValue2 || Value3 != DefaultValue3;
		protected override object Snapshot() => Tuple.Create(Value1, Value2, Value3);
		protected override void RestoreFrom(object copy) { var c = (Tuple<decimal, decimal, decimal>)copy; Value1 = c.Item1; Value2 = c.Item2; Value3 = c.Item3; }
		protected override void ToControls() { v1_txt.Text = Value1.ToString(); v2_txt.Text = Value2.ToString(); v3_txt.Text = Value3.ToString(); }
		/// <summary>
		/// Each value falls back on its own, so one bad box leaves only that value unchanged.
		/// </summary>
		protected override void FromControls() { Value1 = ToDecimal(v1_txt, Value1); Value2 = ToDecimal(v2_txt, Value2); Value3 = ToDecimal(v3_txt, Value3); }
	}

	/// <summary>An SMTP server, with a button that tries it through the engine.</summary>
	public class SMTPServerSettings_PickerControl : PickerPanelBase
	{
		public Tp_SMTPServerSettings Sss { get; set; } = new Tp_SMTPServerSettings();
		/// <summary>
		/// When tpc is null, Test clears the result text instead of checking.
		/// </summary>
		public Communicator tpc;
		readonly TextBox server_txt = new TextBox(), port_txt = new TextBox(), user_txt = new TextBox(), from_txt = new TextBox(), to_txt = new TextBox();
		readonly PasswordBox password_pwd = new PasswordBox();
		readonly TextBlock test_txt = new TextBlock { TextWrapping = TextWrapping.Wrap };

		public SMTPServerSettings_PickerControl()
		{
			AddRow(T._("SMTP server"), server_txt);
			AddRow(T._("Port"), port_txt);
			AddRow(T._("User name"), user_txt);
			AddRow(T._("Password"), password_pwd);
			AddRow(T._("From"), from_txt);
			AddRow(T._("To"), to_txt);
			var test_btn = AddRow(null, new Button { Content = T._("Test") });
			test_btn.Click += (s, e) =>
			{
				// The editors are read into Sss first so the test uses what is typed. These values
				// stay in Sss until a Restore puts the snapshot back.
				FromControls();
				var rc = tpc?.CheckSmtpSettings(Sss);
				// A null result, when there is no tpc, gives empty text; RC.Ok gives "Ok"; any
				// other code gives its description.
				test_txt.Text = rc == null ? "" : rc == RC.Ok ? T._("Ok") : rc.Value.GetDescription();
			};
			AddRow(null, test_txt);
		}

		public override string Title => Sss.IsDataFilled ? $"{Sss.server}:{Sss.port}" : T._("Not set");
		/// <summary>
		/// Any filled-in server counts as modified, so the title is bold whenever one is set.
		/// </summary>
		protected override bool Modified => Sss.IsDataFilled;
		protected override object Snapshot() => Sss.Clone();
		protected override void RestoreFrom(object copy) { Sss.Assign((Tp_SMTPServerSettings)copy); }
		protected override void ToControls()
		{
			server_txt.Text = Sss.server; port_txt.Text = Sss.port.ToString(); user_txt.Text = Sss.userName;
			// A null password shows as an empty box.
			password_pwd.Password = Sss.password ?? ""; from_txt.Text = Sss.fromAddress; to_txt.Text = Sss.toAddress;
		}
		protected override void FromControls()
		{
			// A port that fails to parse keeps the previous one.
			Sss.server = server_txt.Text; Sss.port = ToInt(port_txt, Sss.port); Sss.userName = user_txt.Text;
			Sss.password = password_pwd.Password; Sss.fromAddress = from_txt.Text; Sss.toAddress = to_txt.Text;
		}
	}

	/// <summary>
	/// The interface language: one of the translations (xx.mo or xx_YY.mo) in the Localization
	/// folder beside the program, or English.
	/// </summary>
	public class LanguageSelector_PickerControl : PickerPanelBase
	{
		/// <summary>"de" or, for a regional translation, "de-AT".</summary>
		public string FullId { get; private set; }
		/// <summary>
		/// Always the part before the first '-', for example "de" from "de-AT".
		/// </summary>
		public string LangId { get; private set; }
		/// <summary>
		/// When null or empty, Modified is always false.
		/// </summary>
		readonly string defaultFullId;
		readonly ComboBox lang_cbx = new ComboBox();

		public LanguageSelector_PickerControl(string langId, string defaultFullId)
		{
			this.defaultFullId = defaultFullId;
			SetId(langId);
			lang_cbx.Items.Add("en");
			// When GetDirectoryName gives null, Path.Combine leaves the relative path
			// "Localization", which resolves against the current directory.
			var folder = Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location) ?? "", "Localization");
			// File names are sorted, and underscores become dashes, so "de_AT.mo" is listed as
			// "de-AT". Names already listed, such as the built-in "en", are not added twice.
			if (Directory.Exists(folder))
				foreach (var f in Directory.GetFiles(folder, "*.mo").Select(Path.GetFileNameWithoutExtension).OrderBy(x => x))
					if (!lang_cbx.Items.Contains(f.Replace('_', '-')))
						lang_cbx.Items.Add(f.Replace('_', '-'));
			AddRow(T._("Language"), lang_cbx);
		}

		void SetId(string id)
		{
			// Null becomes "en". "de_AT" gives LangId "de" and FullId "de-AT", while "de" gives
			// LangId "de" and an empty FullId, so Id yields the full form only when there is one.
			id = (id ?? "en").Replace('_', '-');
			LangId = id.Split('-')[0];
			FullId = id.Contains('-') ? id : "";
		}

		string Id => FullId.IsNullOrEmpty() ? LangId : FullId;
		public override string Title => Id;
		/// <summary>
		/// The default is normalised the same way, so a default of "de_AT" and an Id of "de-AT" do
		/// not count as modified.
		/// </summary>
		protected override bool Modified => !defaultFullId.IsNullOrEmpty() && Id != defaultFullId.Replace('_', '-');
		protected override object Snapshot() => Id;
		protected override void RestoreFrom(object copy) { SetId((string)copy); }
		/// <summary>
		/// An Id with no translation file is added to the list so the current choice can still be
		/// selected.
		/// </summary>
		protected override void ToControls() { if (!lang_cbx.Items.Contains(Id)) lang_cbx.Items.Add(Id); lang_cbx.SelectedItem = Id; }
		/// <summary>
		/// With nothing selected, the language stays as it was.
		/// </summary>
		protected override void FromControls() { if (lang_cbx.SelectedItem is string s) SetId(s); }
	}

	/// <summary>The folder file dialogs open in, or the last one opened.</summary>
	public class InitialFolderSelector_PickerControl : PickerPanelBase
	{
		/// <summary>
		/// There is no Modified override, so the base returns false and this title never turns
		/// bold.
		/// </summary>
		public string InitialFolder { get; private set; }
		public bool RememberLastOpenedFolder { get; private set; }
		readonly TextBox folder_txt = new TextBox();
		readonly CheckBox remember_chk = new CheckBox { Content = T._("Remember the last opened folder") };

		public InitialFolderSelector_PickerControl(string initialFolder, bool rememberLastOpenedFolder)
		{
			InitialFolder = initialFolder;
			RememberLastOpenedFolder = rememberLastOpenedFolder;
			AddRow(T._("Folder"), folder_txt);
			AddRow(null, remember_chk);
		}

		/// <summary>
		/// When remembering, the title shows that label instead of the folder, and a null folder
		/// shows as "".
		/// </summary>
		public override string Title => RememberLastOpenedFolder ? T._("Last opened folder") : InitialFolder ?? "";
		protected override object Snapshot() => Tuple.Create(InitialFolder, RememberLastOpenedFolder);
		protected override void RestoreFrom(object copy) { var c = (Tuple<string, bool>)copy; InitialFolder = c.Item1; RememberLastOpenedFolder = c.Item2; }
		protected override void ToControls() { folder_txt.Text = InitialFolder; remember_chk.IsChecked = RememberLastOpenedFolder; }
		/// <summary>
		/// The folder is stored as typed, with no check that it exists.
		/// </summary>
		protected override void FromControls() { InitialFolder = folder_txt.Text; RememberLastOpenedFolder = remember_chk.IsChecked == true; }
	}

	/// <summary>Every N pages of a document become a print job of their own (0: off).</summary>
	public class PrintEveryNPagesAsNewPrintJob_PickerControl : PickerPanelBase
	{
		public int N { get; set; }
		readonly TextBox n_txt = new TextBox();

		public PrintEveryNPagesAsNewPrintJob_PickerControl() { AddRow(T._("Pages per print job (0 - off)"), n_txt); }

		/// <summary>
		/// Reads the INI entry named by the prefix plus "PrintEveryNPagesAsNewPrintJob", with 0
		/// when it is absent. Set writes the same key.
		/// </summary>
		public override void Get(IniFile ini, string section, string entryNamePrefix = "") { N = ini.GetInt(section, entryNamePrefix + "PrintEveryNPagesAsNewPrintJob", 0); }
		public override void Set(IniFile ini, string section, string entryNamePrefix = "") { ini.SetInt(section, entryNamePrefix + "PrintEveryNPagesAsNewPrintJob", N); }
		/// <summary>
		/// N of 3 shows "Every 3 page(s)"; zero or less shows "Off".
		/// </summary>
		public override string Title => N <= 0 ? T._("Off") : string.Format(T._("Every {0} page(s)"), N);
		protected override bool Modified => N > 0;
		protected override object Snapshot() => N;
		protected override void RestoreFrom(object copy) { N = (int)copy; }
		protected override void ToControls() { n_txt.Text = N.ToString(); }
		/// <summary>
		/// Negative input is stored as 0, which turns the feature off.
		/// </summary>
		protected override void FromControls() { N = Math.Max(0, ToInt(n_txt, N)); }
	}

	/// <summary>Print only the service pages (cover, report), for all file types or the chosen ones.</summary>
	public class PrintServicePagesOnly_PickerControl : PickerPanelBase
	{
		public Tp_PrintServicePagesOnly data = new Tp_PrintServicePagesOnly();
		readonly CheckBox enabled_chk = new CheckBox { Content = T._("Enabled") };
		readonly CheckBox all_chk = new CheckBox { Content = T._("For all file types") };
		readonly TextBox formats_txt = new TextBox();

		public PrintServicePagesOnly_PickerControl()
		{
			AddRow(null, enabled_chk);
			AddRow(null, all_chk);
			AddRow(T._("File types (e.g. Pdf, DocX)"), formats_txt);
		}

		/// <summary>
		/// Loading and saving go to data itself, under the same section and prefix.
		/// </summary>
		public override void Get(IniFile ini, string section, string entryNamePrefix = "") { data.Get(ini, section, entryNamePrefix); }
		public override void Set(IniFile ini, string section, string entryNamePrefix = "") { data.Set(ini, section, entryNamePrefix); }
		/// <summary>
		/// With the feature on and not set to all types, the chosen types are listed, and a null
		/// list gives an empty title.
		/// </summary>
		public override string Title => !data.enabled ? T._("Off") : data.allFormats ? T._("All file types") : string.Join(", ", data.selectedFormats ?? new List<FileType>());
		protected override bool Modified => data.enabled;
		/// <summary>
		/// The copy is made with the copy constructor, and RestoreFrom assigns it back into the
		/// same data object.
		/// </summary>
		protected override object Snapshot() => new Tp_PrintServicePagesOnly(data);
		protected override void RestoreFrom(object copy) { data.Assign((Tp_PrintServicePagesOnly)copy); }
		protected override void ToControls() { enabled_chk.IsChecked = data.enabled; all_chk.IsChecked = data.allFormats; formats_txt.Text = string.Join(", ", data.selectedFormats ?? new List<FileType>()); }
		protected override void FromControls()
		{
			data.enabled = enabled_chk.IsChecked == true;
			data.allFormats = all_chk.IsChecked == true;
			// "pdf, , docx, foo" splits and trims to three names, and the empty entry is dropped.
			// Names match case-insensitively, and names that fail to parse become Unknown and are
			// removed. Because Enum.TryParse also takes numeric text, "3" is kept as the value 3.
			data.selectedFormats = formats_txt.Text.Split(',').Select(s => s.Trim()).Where(s => s != "")
				.Select(s => Enum.TryParse(s, true, out FileType t) ? t : FileType.Unknown).Where(t => t != FileType.Unknown).ToList();
		}
	}

	/// <summary>Several pages on one sheet (collage, booklet).</summary>
	public class MultiplePagesPerSheet_PickerControl : PickerPanelBase
	{
		public Tp_PagesCollage data = new Tp_PagesCollage();
		readonly CheckBox enabled_chk = new CheckBox { Content = T._("Enabled") };
		readonly TextBox hor_txt = new TextBox(), ver_txt = new TextBox();
		readonly CheckBox booklet_chk = new CheckBox { Content = T._("Booklet") };

		public MultiplePagesPerSheet_PickerControl()
		{
			AddRow(null, enabled_chk);
			AddRow(T._("Pages across"), hor_txt);
			AddRow(T._("Pages down"), ver_txt);
			AddRow(null, booklet_chk);
		}

		public override void Get(IniFile ini, string section, string entryNamePrefix = "") { data.Get(ini, section, entryNamePrefix); }
		public override void Set(IniFile ini, string section, string entryNamePrefix = "") { data.Set(ini, section, entryNamePrefix); }
		/// <summary>
		/// Enabled with 2 across and 2 down shows "2 x 2".
		/// </summary>
		public override string Title => data.enabled ? $"{data.horPagesOnTheSheet} x {data.verPagesOnTheSheet}" : T._("Off");
		protected override bool Modified => data.enabled;
		protected override object Snapshot() => data.Clone();
		protected override void RestoreFrom(object copy) { data.Assign((Tp_PagesCollage)copy); }
		protected override void ToControls() { enabled_chk.IsChecked = data.enabled; hor_txt.Text = data.horPagesOnTheSheet.ToString(); ver_txt.Text = data.verPagesOnTheSheet.ToString(); booklet_chk.IsChecked = data.bookletMode; }
		protected override void FromControls()
		{
			data.enabled = enabled_chk.IsChecked == true;
			// Both counts are at least 1, so "0" becomes 1 and bad text keeps the old count.
			data.horPagesOnTheSheet = Math.Max(1, ToInt(hor_txt, data.horPagesOnTheSheet));
			data.verPagesOnTheSheet = Math.Max(1, ToInt(ver_txt, data.verPagesOnTheSheet));
			data.bookletMode = booklet_chk.IsChecked == true;
		}
	}

	/// <summary>What happens to a source file after processing: kept, deleted, moved or copied.</summary>
	public class PostActionOfProcessedFiles : PickerPanelBase
	{
		public Tp_PostProcessFilesAction data = new Tp_PostProcessFilesAction();
		readonly ComboBox action_cbx;
		readonly TextBox folder_txt = new TextBox();

		public PostActionOfProcessedFiles()
		{
			// The choices carry the enum values cast to int, which ToControls and FromControls
			// convert back.
			action_cbx = AddRow(T._("Action"), Choices(new[] {
				Tuple.Create(T._("None"), (int)Tp_PostProcessFilesAction.Action.None), Tuple.Create(T._("Delete"), (int)Tp_PostProcessFilesAction.Action.Delete),
				Tuple.Create(T._("Move to folder"), (int)Tp_PostProcessFilesAction.Action.Move), Tuple.Create(T._("Copy to folder"), (int)Tp_PostProcessFilesAction.Action.Copy) }));
			AddRow(T._("Folder"), folder_txt);
		}

		/// <summary>
		/// Move and Copy show the enum name, not a translated one, followed by the folder in
		/// quotes, for example Move "out".
		/// </summary>
		public override string Title => data.action == Tp_PostProcessFilesAction.Action.None ? T._("None")
			: data.action == Tp_PostProcessFilesAction.Action.Delete ? T._("Delete") : data.action + " \"" + data.folder + "\"";
		protected override bool Modified => data.action != Tp_PostProcessFilesAction.Action.None;
		protected override object Snapshot() => data.Clone<Tp_PostProcessFilesAction>();
		/// <summary>
		/// Only action and folder are copied back, by hand, so data stays the same object across a
		/// Restore.
		/// </summary>
		protected override void RestoreFrom(object copy) { var c = (Tp_PostProcessFilesAction)copy; data.action = c.action; data.folder = c.folder; }
		protected override void ToControls() { action_cbx.SelectedValue = (int)data.action; folder_txt.Text = data.folder; }
		protected override void FromControls()
		{
			if (action_cbx.SelectedValue is int a) data.action = (Tp_PostProcessFilesAction.Action)a;
			// The folder is stored whatever the action. Title shows it only for Move and Copy.
			data.folder = folder_txt.Text;
		}
	}
}
