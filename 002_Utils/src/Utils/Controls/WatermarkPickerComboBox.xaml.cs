/*
 * A drop-down editor for the settings of a text watermark. The settings live in dependency
 * properties, and the edit controls sit inside the template of a ComboBox, where they appear as a
 * popup. Loaded finds the template controls by name and fills their choice lists. Opening the
 * popup saves every property into the _s_ fields and pushes offsets, angle and page range into the
 * controls. Closing then either copies the control values back and raises ValueChanged, when ok is
 * set, or restores the saved values. Set and Get move all settings between the properties and a
 * Tp_TextWatermark.
 */
namespace Utils.Controls
{
	using System;
	using System.Collections.Generic;
	using System.ComponentModel;
	using System.Runtime.CompilerServices;
	using System.Windows;
	using System.Windows.Controls;
	using System.Windows.Controls.Primitives;
	using System.Windows.Documents;
	using System.Windows.Input;
	using System.Windows.Media;

	using TaskProcessor.Communicator;
	using Utils.Localization;
	using static Utils.Localization.T;
	using PageRangeSelection = Utils.PageRangeSelection;

	/// <summary>
	/// Interaction logic for WatermarkPickerComboBox.xaml
	/// </summary>
	public partial class WatermarkPickerComboBox : UserControl, INotifyPropertyChanged
	{
		/// <summary>
		/// These template parts are looked up by name in UserControl_Loaded and stay null until
		/// then; the popup handlers below expect them to be assigned.
		/// </summary>
		private ComboBox SizeUnit_cbx;
		private ComboBox AlignX_cbx;
		private ComboBox AlignY_cbx;
		private ComboBox ZOrder_cbx;
		private ComboBox Unit_cbx;
		private ComboBox PageRangeSelection_cbx;
		private RichTextBoxWithMacros RichText_edt;
		private DecimalUpDown OffsetX_spn;
		private DecimalUpDown OffsetY_spn;
		private DecimalUpDown RotationAngle_spn;
		private TextBox PageRange_edt;
		private RadioButton AllPages_rbt;
		private RadioButton PageRange_rbt;
		private AxisGridXY AxisGridXY_cntl;

		/// <summary>
		/// Decides what Popup_Closed does. Popup_Opened resets it to false, and the OK button or
		/// the key handler may set it to true. When true the control values are committed; when
		/// false the _s_ snapshot is restored.
		/// </summary>
		private bool ok;
		/// <summary>
		/// The _s_ fields are a snapshot of the properties, taken in Popup_Opened. Popup_Closed
		/// writes them back when the popup closes without ok, which undoes any edits made through
		/// bindings while it was open.
		/// </summary>
		private string _s_text;
		private string _s_family;
		private int _s_size;
		private int _s_rotationAngle;
		private Measurement.LengthUnit _s_sizeUnit;
		private Measurement.LengthUnit _s_Unit;
		private bool _s_bold;
		private bool _s_italic;
		private bool _s_underline;
		private bool _s_ignoreHardMarginsOnPage;
		private bool _s_textWrap;
		private bool _s_zOrderForeground;
		private SolidColorBrush _s_textColor;
		private SolidColorBrush _s_backColor;
		private Position _s_alignX;
		private Position _s_alignY;
		private decimal _s_OffsetX;
		private decimal _s_OffsetY;
		private PageRangeSelection _s_pageRangeSelection;
		private string _s_pageRange;
		/// <summary>
		/// Set to true on the first popup opening and never reset. Until then
		/// Unit_cbx_SelectionChanged ignores selection changes.
		/// </summary>
		private bool controlCreated;

		public event PropertyChangedEventHandler PropertyChanged;

		/// <summary>
		/// Raising with the default null name tells listeners that all properties may have changed,
		/// which is how Set and the rollback in Popup_Closed announce a bulk update.
		/// </summary>
		protected virtual void OnPropertyChanged( string propertyName = null)
		{
			this.PropertyChanged?.Invoke( this, new PropertyChangedEventArgs( propertyName));
		}

		/// <summary>
		/// Extra macro entries, in the same label/value shape as macroList. Both macro menus append
		/// them after the built-in list when the list is non-null and non-empty.
		/// </summary>
		public List<Tuple<string, object>> AdditionalMacros
		{
			get { return (List<Tuple<string, object>>)GetValue( AdditionalMacrosProperty); }
			set { this.SetValue( AdditionalMacrosProperty, value); }
		}
		public static readonly DependencyProperty
			AdditionalMacrosProperty = DependencyProperty.Register(
				nameof( AdditionalMacros), typeof( List<Tuple<string, object>>), typeof( WatermarkPickerComboBox),
				new UIPropertyMetadata( null));

		public string Text
		{
			get { return (string)GetValue( TextProperty); }
			set { this.SetValue( TextProperty, value); }
		}
		public static readonly DependencyProperty
			TextProperty = DependencyProperty.Register(
				nameof( Text), typeof( string), typeof( WatermarkPickerComboBox),
				new UIPropertyMetadata( ""));

		public string Family
		{
			get { return (string)GetValue( FamilyProperty); }
			set { this.SetValue( FamilyProperty, value); }
		}
		public static readonly DependencyProperty
			FamilyProperty = DependencyProperty.Register(
				nameof( Family), typeof( string), typeof( WatermarkPickerComboBox),
				new UIPropertyMetadata( "Arial"));

		public int Size
		{
			get { return (int)GetValue( SizeProperty); }
			set { this.SetValue( SizeProperty, value); }
		}
		public static readonly DependencyProperty
			SizeProperty = DependencyProperty.Register(
				nameof( Size), typeof( int), typeof( WatermarkPickerComboBox),
				new UIPropertyMetadata( 12));

		public Measurement.LengthUnit SizeUnit
		{
			get { return (Measurement.LengthUnit)GetValue( SizeUnitProperty); }
			set { this.SetValue( SizeUnitProperty, value); }
		}
		public static readonly DependencyProperty
			SizeUnitProperty = DependencyProperty.Register(
				nameof( SizeUnit), typeof( Measurement.LengthUnit), typeof( WatermarkPickerComboBox),
				new UIPropertyMetadata( Measurement.LengthUnit.Point72));

		public bool Bold
		{
			get { return (bool)GetValue( BoldProperty); }
			set { this.SetValue( BoldProperty, value); }
		}
		public static readonly DependencyProperty
			BoldProperty = DependencyProperty.Register(
				nameof( Bold), typeof( bool), typeof( WatermarkPickerComboBox),
				new UIPropertyMetadata( false));

		public bool Italic
		{
			get { return (bool)GetValue( ItalicProperty); }
			set { this.SetValue( ItalicProperty, value); }
		}
		public static readonly DependencyProperty
			ItalicProperty = DependencyProperty.Register(
				nameof( Italic), typeof( bool), typeof( WatermarkPickerComboBox),
				new UIPropertyMetadata( false));

		public bool Underline
		{
			get { return (bool)GetValue( UnderlineProperty); }
			set { this.SetValue( UnderlineProperty, value); }
		}
		public static readonly DependencyProperty
			UnderlineProperty = DependencyProperty.Register(
				nameof( Underline), typeof( bool), typeof( WatermarkPickerComboBox),
				new UIPropertyMetadata( false));

		public SolidColorBrush TextColor
		{
			get { return (SolidColorBrush)GetValue( TextColorProperty); }
			set { this.SetValue( TextColorProperty, value); }
		}
		public static readonly DependencyProperty
			TextColorProperty = DependencyProperty.Register(
				nameof( TextColor), typeof( SolidColorBrush), typeof( WatermarkPickerComboBox),
				new UIPropertyMetadata( new SolidColorBrush( Func.ToColor( 0xFF000000))));

		public SolidColorBrush BackgroundColor
		{
			get { return (SolidColorBrush)GetValue( BackgroundColorProperty); }
			set { this.SetValue( BackgroundColorProperty, value); }
		}
		public static readonly DependencyProperty
			BackgroundColorProperty = DependencyProperty.Register(
				nameof( BackgroundColor), typeof( SolidColorBrush), typeof( WatermarkPickerComboBox),
				new UIPropertyMetadata( new SolidColorBrush( Func.ToColor( 0xFFFFFFFF))));

		/// <summary>
		/// Read-only colour taken from DefaultWatermark. When DefaultWatermark is null, it falls
		/// back to the DefBackgroundColor of a freshly constructed Tp_TextWatermark.
		/// </summary>
		public Color DefaultBackgroundColor
		{
			get { return Func.ToColor( DefaultWatermark?.DefBackgroundColor ?? new Tp_TextWatermark().DefBackgroundColor); }
		}

		public Position AlignX
		{
			get { return (Position)GetValue( AlignXProperty); }
			set { this.SetValue( AlignXProperty, value); }
		}
		public static readonly DependencyProperty
			AlignXProperty = DependencyProperty.Register(
				nameof( AlignX), typeof( Position), typeof( WatermarkPickerComboBox),
				new UIPropertyMetadata( Position.super));

		public Position AlignY
		{
			get { return (Position)GetValue( AlignYProperty); }
			set { this.SetValue( AlignYProperty, value); }
		}
		public static readonly DependencyProperty
			AlignYProperty = DependencyProperty.Register(
				nameof( AlignY), typeof( Position), typeof( WatermarkPickerComboBox),
				new UIPropertyMetadata( Position.super));

		public decimal OffsetX
		{
			get { return (decimal)GetValue( OffsetXProperty); }
			set { this.SetValue( OffsetXProperty, value); }
		}
		public static readonly DependencyProperty
			OffsetXProperty = DependencyProperty.Register(
				nameof( OffsetX), typeof( decimal), typeof( WatermarkPickerComboBox),
				new UIPropertyMetadata( 0.0M));

		public decimal OffsetY
		{
			get { return (decimal)GetValue( OffsetYProperty); }
			set { this.SetValue( OffsetYProperty, value); }
		}
		public static readonly DependencyProperty
			OffsetYProperty = DependencyProperty.Register(
				nameof( OffsetY), typeof( decimal), typeof( WatermarkPickerComboBox),
				new UIPropertyMetadata( 0.0M));

		/// <summary>
		/// Unit of OffsetX and OffsetY. It also selects the display pattern held in UnitFrmStr, for
		/// example Percent gives "{0}%".
		/// </summary>
		public Measurement.LengthUnit Unit
		{
			get { return (Measurement.LengthUnit)GetValue( UnitProperty); }
			set { this.SetValue( UnitProperty, value); }
		}
		public static readonly DependencyProperty
			UnitProperty = DependencyProperty.Register(
				nameof( Unit), typeof( Measurement.LengthUnit), typeof( WatermarkPickerComboBox),
				new UIPropertyMetadata( Measurement.LengthUnit.Percent));

		public bool ZOrderForeground
		{
			get { return (bool)GetValue( ZOrderForegroundProperty); }
			set { this.SetValue( ZOrderForegroundProperty, value); }
		}
		public static readonly DependencyProperty
			ZOrderForegroundProperty = DependencyProperty.Register(
				nameof( ZOrderForeground), typeof( bool), typeof( WatermarkPickerComboBox),
				new UIPropertyMetadata( true));

		/// <summary>
		/// The literal "all" is the marker Popup_Opened and Popup_Closed use for the all-pages
		/// radio choice. Any other string is treated as a typed range.
		/// </summary>
		public string PageRange
		{
			get { return (string)GetValue( PageRangeProperty); }
			set { this.SetValue( PageRangeProperty, value); }
		}
		public static readonly DependencyProperty
			PageRangeProperty = DependencyProperty.Register(
				nameof( PageRange), typeof( string), typeof( WatermarkPickerComboBox),
				new UIPropertyMetadata( "all"));

		public PageRangeSelection PageRangeSelection
		{
			get { return (PageRangeSelection)GetValue( PageRangeSelectionProperty); }
			set { this.SetValue( PageRangeSelectionProperty, value); }
		}
		public static readonly DependencyProperty
			PageRangeSelectionProperty = DependencyProperty.Register(
				nameof( PageRangeSelection), typeof( PageRangeSelection), typeof( WatermarkPickerComboBox),
				new UIPropertyMetadata( PageRangeSelection.All));

		public bool IgnoreHardMarginsOnPage
		{
			get { return (bool)GetValue( IgnoreHardMarginsOnPageProperty); }
			set { this.SetValue( IgnoreHardMarginsOnPageProperty, value); }
		}
		public static readonly DependencyProperty
			IgnoreHardMarginsOnPageProperty = DependencyProperty.Register(
				nameof( IgnoreHardMarginsOnPage), typeof( bool), typeof( WatermarkPickerComboBox),
				new UIPropertyMetadata( false));

		public bool TextWrap
		{
			get { return (bool)GetValue( TextWrapProperty); }
			set { this.SetValue( TextWrapProperty, value); }
		}
		public static readonly DependencyProperty
			TextWrapProperty = DependencyProperty.Register(
				nameof( TextWrap), typeof( bool), typeof( WatermarkPickerComboBox),
				new UIPropertyMetadata( true));

		/// <summary>
		/// Held as an int, although it is edited in a decimal spinner; Popup_Closed truncates the
		/// spinner value when it commits.
		/// </summary>
		public int RotationAngle
		{
			get { return (int)GetValue( RotationAngleProperty); }
			set { this.SetValue( RotationAngleProperty, value); }
		}
		public static readonly DependencyProperty
			RotationAngleProperty = DependencyProperty.Register( nameof( RotationAngle), typeof( int), typeof( WatermarkPickerComboBox),
				new UIPropertyMetadata( 0));

		public bool ForPrinting
		{
			get { return (bool)GetValue( ForPrintingProperty); }
			set { this.SetValue( ForPrintingProperty, value); }
		}
		public static readonly DependencyProperty
			ForPrintingProperty = DependencyProperty.Register( nameof( ForPrinting), typeof( bool), typeof( WatermarkPickerComboBox),
				new UIPropertyMetadata( true));

		public SolidColorBrush TitleForeColor
		{
			get { return (SolidColorBrush)GetValue( TitleForeColorProperty); }
			set { this.SetValue( TitleForeColorProperty, value); }
		}
		public static readonly DependencyProperty
			TitleForeColorProperty = DependencyProperty.Register( nameof( TitleForeColor), typeof( SolidColorBrush), typeof( WatermarkPickerComboBox),
				new UIPropertyMetadata( new SolidColorBrush( Func.ToColor( 0xFF000000)))); // Black

		public SolidColorBrush TitlePlaceholderForeColor
		{
			get { return (SolidColorBrush)GetValue( TitlePlaceholderForeColorProperty); }
			set { this.SetValue( TitlePlaceholderForeColorProperty, value); }
		}
		public static readonly DependencyProperty
			TitlePlaceholderForeColorProperty = DependencyProperty.Register( nameof( TitlePlaceholderForeColor), typeof( SolidColorBrush), typeof( WatermarkPickerComboBox),
				new UIPropertyMetadata( Brushes.Gray));

		
		/// <summary>
		/// In this file it is read only by DefaultBackgroundColor.
		/// </summary>
		public Tp_TextWatermark DefaultWatermark
		{
			get { return (Tp_TextWatermark)GetValue( DefaultWatermarkProperty); }
			set { this.SetValue( DefaultWatermarkProperty, value); }
		}
		public static readonly DependencyProperty
			DefaultWatermarkProperty = DependencyProperty.Register( nameof( DefaultWatermark), typeof( Tp_TextWatermark), typeof( WatermarkPickerComboBox),
				new UIPropertyMetadata( null));

		/// <summary>
		/// Format pattern with one placeholder for the offset spinners. It is recomputed by
		/// GetUnitFrmStr in Loaded and after each unit change once the popup has opened.
		/// </summary>
		public string UnitFrmStr
		{
			get { return (string)GetValue( UnitFrmStrProperty); }
			set { this.SetValue( UnitFrmStrProperty, value); }
		}
		public static readonly DependencyProperty
			UnitFrmStrProperty = DependencyProperty.Register( nameof( UnitFrmStr), typeof( string), typeof( WatermarkPickerComboBox),
				new UIPropertyMetadata( ""));

		/// <summary>
		/// Maps Unit to a pattern, e.g. Millimetre gives "{0} mm" and Inch gives {0} followed by a
		/// double-quote sign. Units not listed, such as Point72, fall through to an empty string.
		/// </summary>
		private string GetUnitFrmStr()
		{
			switch( Unit)
			{
				case Measurement.LengthUnit.Percent: return "{0}%";
				case Measurement.LengthUnit.Point100: return "{0}"; // 1/72"
				case Measurement.LengthUnit.Millimetre: return "{0} mm";
				case Measurement.LengthUnit.Centimetre: return "{0} cm";
				case Measurement.LengthUnit.Inch: return "{0}\"";
			}
			return "";
		}

		/// <summary>
		/// Built-in macro menu tree. An entry is a label paired either with a macro string or with
		/// a nested array that forms a deeper menu level, and null entries sit between groups.
		/// OnMenuItemClick inserts a clicked item's Tag when it is a string. The SrcFileName(...)
		/// arguments are regular expressions applied to the file name.
		/// </summary>
		private readonly Tuple<string, object>[] macroList = new[]
		{
			new Tuple<string, object>( _( "Filename"),
				new[]
				{
					new Tuple<string, object>( _( "Source file name"), "SrcFileName"),
					new Tuple<string, object>( _( "Regular expression of source file name"),
						new[]
						{
							new Tuple<string, object>(
								_( "Take digits from the beginning"),
								"SrcFileName(\"^(\\d+)\")"),
							new Tuple<string, object>(
								_( "Take digits from the end"),
								"SrcFileName(\"(\\d+)$\")"),
							new Tuple<string, object>(
								_( "Take any first 10 symbols", "Context: Any first 10 symbols"),
								"SrcFileName(\"^(.{1,10})\")"),
							new Tuple<string, object>(
								_( "Take any symbols after dash", "Context: Any symbols after dash"),
								"SrcFileName(\"-(.*)\")"),
							new Tuple<string, object>(
								_( "Cut \"quick brown fox\" from filename", "Context: Cut substring \"[custom text]\" https://en.wikipedia.org/wiki/The_quick_brown_fox_jumps_over_the_lazy_dog"),
								"SrcFileName(\"(.*)quick brown fox(.*)\")"),
							new Tuple<string, object>(
								_( "Cut one character"),
								"SrcFileName(\"^.{1}(.*?)$\")"),
						}),
					new Tuple<string, object>( _( "Source file extension"), "SrcFileExt"),
					new Tuple<string, object>( _( "Source file folder"), "SrcFileFolder"),
					new Tuple<string, object>( _( "Source file folder name"), "SrcFileFolderName"),
					new Tuple<string, object>( _( "Source file path"), "SrcFileFullpath"),
					new Tuple<string, object>( _( "Source file path, 1-st part"), "SrcFileFullpath(1)"),
					new Tuple<string, object>( _( "Source file path, 2-nd part"), "SrcFileFullpath(2)"),
					new Tuple<string, object>( _( "Source file path, 3-rd part"), "SrcFileFullpath(3)"),
					new Tuple<string, object>( _( "Source file type"), "SrcFileType"),
					null,
					new Tuple<string, object>( _( "Container name"), "ContainerName"),
				}),
			new Tuple<string, object>( _( "File attributes"),
				new[]
				{
					new Tuple<string, object>( _( "Source file date"), "SrcFileDate"),
					new Tuple<string, object>( _( "Source file time"), "SrcFileTime"),
					null,
					new Tuple<string, object>( _( "Source file author"), "Author"),
					new Tuple<string, object>( _( "Source file creator"), "Creator"),
					new Tuple<string, object>( _( "Source file custom text"), "CustomText"),
				}),
			null,
			new Tuple<string, object>( _( "Source file pages"), "SrcFilePages"),
			new Tuple<string, object>( _( "Source file page number (numeric format)"), "SrcFilePageNo"),
			new Tuple<string, object>( _( "Source file page number (text format)"), "SrcFilePageNo(Words)"),
			null,
			new Tuple<string, object>( _( "User name"), "User"),
			new Tuple<string, object>( _( "Computer name"), "Computer"),
			null,
			new Tuple<string, object>( _( "Date/Time"),
				new[]
				{
					new Tuple<string, object>( _( "Full date"), "Date*LocalDate*"),
					new Tuple<string, object>( _( "Year"), "Date(yyyy)"),
					new Tuple<string, object>( _( "Month"), "Date(MM)"),
					new Tuple<string, object>( _( "Day"), "Date(dd)"),
					null,
					new Tuple<string, object>( _( "Full time"), "Time*LocalTime*"),
					new Tuple<string, object>( _( "Hour"), "Time(HH)"),
					new Tuple<string, object>( _( "Minute"), "Time(mm)"),
					new Tuple<string, object>( _( "Second"), "Time(ss)"),
					new Tuple<string, object>( _( "Millisecond"), "Time(ms)"),
				}),
			null,
			new Tuple<string, object>( _( "Copies"), "Copies"),
			new Tuple<string, object>( _( "Copy"), "Copy"),
			null,
			new Tuple<string, object>( _( "Item number in the List"), "ListItemNo"),
		};

		private readonly ComboBoxPickerHelper cbp = new ComboBoxPickerHelper();

		public WatermarkPickerComboBox()
		{
            this.InitializeComponent();
		}

		/// <summary>
		/// Runs once the control is loaded. It finds each named part in the combo's template and
		/// fills the choice lists. Each selection is set after its items are added, because a
		/// SelectedValue assigned to an empty combo has nothing to match.
		/// </summary>
		private void UserControl_Loaded(
            object sender,
            RoutedEventArgs e)
		{
            cbp.Set( WatermarkPickerCombo, "Popup", "DropDown");

			SizeUnit_cbx = WatermarkPickerCombo.Template.FindName( "SizeUnit_cbx", WatermarkPickerCombo) as ComboBox;
			// Without the template part the lookup yields null. In that case the method stops
			// before any list is filled, and the other parts stay unassigned.
			if( SizeUnit_cbx == null)
			{
				return;
			}
			RichText_edt = WatermarkPickerCombo.Template.FindName( "RichText_edt", WatermarkPickerCombo) as RichTextBoxWithMacros;
			AlignX_cbx = WatermarkPickerCombo.Template.FindName( "AlignX_cbx", WatermarkPickerCombo) as ComboBox;
			AlignY_cbx = WatermarkPickerCombo.Template.FindName( "AlignY_cbx", WatermarkPickerCombo) as ComboBox;
			ZOrder_cbx = WatermarkPickerCombo.Template.FindName( "ZOrder_cbx", WatermarkPickerCombo) as ComboBox;
			Unit_cbx = WatermarkPickerCombo.Template.FindName( "Unit_cbx", WatermarkPickerCombo) as ComboBox;
			OffsetX_spn = WatermarkPickerCombo.Template.FindName( "OffsetX_spn", WatermarkPickerCombo) as DecimalUpDown;
			OffsetY_spn = WatermarkPickerCombo.Template.FindName( "OffsetY_spn", WatermarkPickerCombo) as DecimalUpDown;
			RotationAngle_spn = WatermarkPickerCombo.Template.FindName( "RotationAngle_spn", WatermarkPickerCombo) as DecimalUpDown;
			AxisGridXY_cntl = WatermarkPickerCombo.Template.FindName( "AxisGridXY_cntl", WatermarkPickerCombo) as AxisGridXY;

			// Each item shows the localized name as Content and carries the Position value in Tag,
			// so that assigning SelectedValue = AlignX on the next line can find it.
			LocalizedEnums.GetNamesOf_HorizontalPosition_T().ForEach(
				( x) =>
				{
					AlignX_cbx.Items.Add(
						new ComboBoxItem
						{
							Content = x.Item1,
							Tag = x.Item2,
						});
				});
			AlignX_cbx.SelectedValue = AlignX;

			LocalizedEnums.GetNamesOf_VerticalPosition_T().ForEach(
				( x) =>
				{
					AlignY_cbx.Items.Add(
						new ComboBoxItem
						{
							Content = x.Item1,
							Tag = x.Item2,
						});
				});
			AlignY_cbx.SelectedValue = AlignY;

			//font
			SizeUnit_cbx.Items.Add(
				new ComboBoxItem
				{
					Content = _( "Points", "typography:  1/72 of an inch"),
					Tag = Measurement.LengthUnit.Point72,
				});
			// SizeUnit_cbx offers only these two font size units, and Unit_cbx below offers four
			// offset units. Neither combo gets a SelectedValue here.
			SizeUnit_cbx.Items.Add(
				new ComboBoxItem
				{
					Content = _( "Percent of document height"),
					Tag = Measurement.LengthUnit.Percent,
				});

			AllPages_rbt = WatermarkPickerCombo.Template.FindName( "AllPages_rbt", WatermarkPickerCombo) as RadioButton;
			PageRange_rbt = WatermarkPickerCombo.Template.FindName( "PageRange_rbt", WatermarkPickerCombo) as RadioButton;
			PageRange_edt = WatermarkPickerCombo.Template.FindName( "PageRange_edt", WatermarkPickerCombo) as TextBox;

			// The Tags are the bool values themselves, so ZOrderForeground can be assigned to
			// SelectedValue and later unboxed straight back in Popup_Closed.
			ZOrder_cbx.Items.Add( new ComboBoxItem { Content = _( "In the foreground"), Tag = true});
			ZOrder_cbx.Items.Add(new ComboBoxItem {Content = _( "In the background"), Tag = false});
			ZOrder_cbx.SelectedValue = ZOrderForeground;

			// This part is fetched here, just before it is filled, rather than with the other
			// lookups above.
			PageRangeSelection_cbx = WatermarkPickerCombo.Template.FindName("PageRangeSelection_cbx", WatermarkPickerCombo) as ComboBox;
			PageRangeSelection_cbx.Items.Add(new ComboBoxItem { Content = _("All"), Tag = PageRangeSelection.All });
			PageRangeSelection_cbx.Items.Add(new ComboBoxItem {Content = _("Even"), Tag = PageRangeSelection.Even});
			PageRangeSelection_cbx.Items.Add(new ComboBoxItem {Content = _("Odd"), Tag = PageRangeSelection.Odd});
			PageRangeSelection_cbx.SelectedValue = PageRangeSelection;

			// Offset units offered to the user, each paired with its localized label; the unit
			// goes into Tag and the label into Content.
			new List<Tuple<Measurement.LengthUnit, string>>
			{
				new Tuple<Measurement.LengthUnit, string>( Measurement.LengthUnit.Percent, _( "Percent of document width/height", "Context: Measurement unit")),
				new Tuple<Measurement.LengthUnit, string>( Measurement.LengthUnit.Millimetre, _( "Millimeter", "Context: Measurement unit")),
				new Tuple<Measurement.LengthUnit, string>( Measurement.LengthUnit.Centimetre, _( "Centimeter", "Context: Measurement unit")),
				new Tuple<Measurement.LengthUnit, string>( Measurement.LengthUnit.Inch, _( "Inch", "Context: Measurement unit")),
			}.ForEach(
				( x) =>
				{
					Unit_cbx.Items.Add(
						new ComboBoxItem
						{
							Content = x.Item2,
							Tag = x.Item1,
						});
				});

			// Initialises the spinner pattern from the current Unit, because
			// Unit_cbx_SelectionChanged does nothing before the first popup opening.
			UnitFrmStr = GetUnitFrmStr();
		}

		/// <summary>
		/// Copies the current brush values into the control's resources under the keys the template
		/// uses. This happens once per template application, so later assignments to these brush
		/// properties do not reach the resources until the template is applied again.
		/// </summary>
		public override void OnApplyTemplate()
		{
			this.Resources[ "NormalBorder"] = ComboBox_Static_Border;
			this.Resources[ "NormalBackground"] = ComboBox_Static_Background;
			this.Resources[ "NormalGlyph"] = ComboBox_Static_Glyph;
		}

		public SolidColorBrush ComboBox_Static_Border
		{
			get { return (SolidColorBrush)GetValue( ComboBox_Static_BorderProperty); }
			set { this.SetValue( ComboBox_Static_BorderProperty, value); }
		}
		public static readonly DependencyProperty
			ComboBox_Static_BorderProperty = DependencyProperty.Register(
				nameof( ComboBox_Static_Border), typeof( SolidColorBrush), typeof( WatermarkPickerComboBox),
				new PropertyMetadata( new SolidColorBrush( Func.ToColor( 0xFFACACAC))));

		public SolidColorBrush ComboBox_Static_Glyph
		{
			get { return (SolidColorBrush)GetValue( ComboBox_Static_GlyphProperty); }
			set { this.SetValue( ComboBox_Static_GlyphProperty, value); }
		}
		public static readonly DependencyProperty
			ComboBox_Static_GlyphProperty = DependencyProperty.Register(
				nameof( ComboBox_Static_Glyph), typeof( SolidColorBrush), typeof( WatermarkPickerComboBox),
				new PropertyMetadata( new SolidColorBrush( Func.ToColor( 0xFF606060))));

		public LinearGradientBrush ComboBox_Static_Background
		{
			get { return (LinearGradientBrush)GetValue( ComboBox_Static_BackgroundProperty); }
			set { this.SetValue( ComboBox_Static_BackgroundProperty, value); }
		}
		public static readonly DependencyProperty
			ComboBox_Static_BackgroundProperty = DependencyProperty.Register(
				nameof( ComboBox_Static_Background), typeof( LinearGradientBrush), typeof( WatermarkPickerComboBox),
				new PropertyMetadata( new LinearGradientBrush( Func.ToColor( 0xFFF0F0F0), Func.ToColor( 0xFFE5E5E5),
					new Point( 0.0, 1.0),
					new Point( 0.0, 0.0))));

		/// <summary>
		/// A handler stored as a property value rather than an event. Popup_Closed invokes it only
		/// on a committed close, passing the popup's sender and null arguments. A cancelled close
		/// does not call it.
		/// </summary>
		public RoutedEventHandler ValueChanged
		{
			get { return (RoutedEventHandler)GetValue( ValueChangedProperty); }
			set { this.SetValue( ValueChangedProperty, value); }
		}
		// Using a DependencyProperty as the backing store for ValueChanged.  This enables animation, styling, binding, etc...
		public static readonly DependencyProperty
			ValueChangedProperty = DependencyProperty.Register(
				nameof( ValueChanged), typeof( RoutedEventHandler), typeof( WatermarkPickerComboBox));

		/// <summary>
		/// Refreshes the unit pattern and forces both offset spinners to redisplay, so the shown
		/// suffix follows the newly chosen unit. Before the first popup opening this does nothing.
		/// </summary>
		private void Unit_cbx_SelectionChanged(
            object sender,
            SelectionChangedEventArgs e)
		{
			if( controlCreated)
			{
				UnitFrmStr = GetUnitFrmStr();
				OffsetX_spn.ForceRefreshValue();
				OffsetY_spn.ForceRefreshValue();
			}
		}

		/// <summary>
		/// Prepares the popup each time it opens. It sizes the rich-text editor, resets ok,
		/// snapshots all properties and copies the current values into the controls that are not
		/// pushed by the code around them.
		/// </summary>
		private void Popup_Opened(
            object sender,
            EventArgs e)
		{
			controlCreated = true;

			var grid = WatermarkPickerCombo.Template.FindName( "DropDown", WatermarkPickerCombo) as Grid;
			if( (grid != null)
			&& ( grid.ActualWidth != Double.NaN))
			{
				// Keeps the editor narrower than the drop-down grid, e.g. a grid 400 wide gives
				// the editor a MaxWidth of 380.
				RichText_edt.MaxWidth = grid.ActualWidth - 20; // 10 у соседнего Grid'а и еще 10 у него же, но уже его.
			}

			// Must be reset on every opening; otherwise a previous OK would make a later plain
			// close commit.
			ok = false;
			_s_pageRange = PageRange;
			_s_pageRangeSelection = PageRangeSelection;
			_s_text = Text;
			_s_alignX = AlignX;
			_s_alignY = AlignY;
			_s_OffsetX = OffsetX;
			_s_OffsetY = OffsetY;
			_s_Unit = Unit;
			_s_rotationAngle = RotationAngle;
			_s_zOrderForeground = ZOrderForeground;
			_s_ignoreHardMarginsOnPage = IgnoreHardMarginsOnPage;
			_s_textWrap = TextWrap;
			_s_family = Family;
			_s_size = Size;
			_s_sizeUnit = SizeUnit;
			_s_bold = Bold;
			_s_italic = Italic;
			_s_underline = Underline;
			_s_textColor = TextColor;
			_s_backColor = BackgroundColor;

			OffsetX_spn.Value = OffsetX;
			OffsetY_spn.Value = OffsetY;
			RotationAngle_spn.Value = RotationAngle;
			// "all" checks All pages and clears the edit box. Any other value, e.g. "2-5", checks
			// the range button and shows "2-5" in the box.
			AllPages_rbt.IsChecked = ( PageRange == "all");
			PageRange_rbt.IsChecked = !AllPages_rbt.IsChecked;
			PageRange_edt.Text = (PageRange == "all")
				? ""
				: PageRange;
			// Moves the spinner off OffsetX and back again, so anything reacting to a change of
			// its value runs even when the spinner already held OffsetX.
			var x = OffsetX;
			OffsetX_spn.Value -= 0.01M;
			OffsetX_spn.Value = x;
			// Called last, after the offsets are in the spinners, so the grid thumb is placed from
			// the current values.
			AxisGridXY_cntl.UpdateThumbPosition();
		}

		/// <summary>
		/// Ends an editing session. With ok set, it copies the selections and spinner values into
		/// the properties and invokes ValueChanged. Without ok, it writes back every value saved in
		/// Popup_Opened.
		/// </summary>
		private void Popup_Closed(
            object sender,
            EventArgs e)
		{
			if( ok)
			{
				// Each combo needs a selection here, because SelectedValue is unboxed straight to
				// a value type and a null would throw.
				SizeUnit = (Measurement.LengthUnit)SizeUnit_cbx.SelectedValue;
				AlignX = (Position)AlignX_cbx.SelectedValue;
				AlignY = (Position)AlignY_cbx.SelectedValue;
				ZOrderForeground = (bool)ZOrder_cbx.SelectedValue;
				OffsetX = OffsetX_spn.Value;
				OffsetY = OffsetY_spn.Value;
				Unit = (Measurement.LengthUnit)Unit_cbx.SelectedValue;
				// The explicit cast truncates toward zero, e.g. a spinner value of 45.7 becomes 45
				// and -45.7 becomes -45.
				RotationAngle = (int)RotationAngle_spn.Value;
				PageRangeSelection = (PageRangeSelection)PageRangeSelection_cbx.SelectedValue;

				// All pages checked, or an unset (null) radio state, gives "all". Otherwise the
				// trimmed box text is used, e.g. " 1-3 " becomes "1-3", and a box that is empty
				// after trimming also gives "all".
				PageRange =
					( AllPages_rbt.IsChecked != false)
					? "all"
					: (PageRange_edt.Text.Trim().IsEmpty())
					? "all"
					: PageRange_edt.Text.Trim();

				// вызывает обработчик присваивания свойству Text, следовательно и нас, UserControl'а
				ValueChanged?.Invoke( sender, null);
				// Leaves here so the rollback below cannot overwrite the values just committed.
				return;
			}

			// Rollback path, reached by Cancel, by closing the popup some other way, or when the
			// key handler left ok false.
			PageRange = _s_pageRange;
			PageRangeSelection = _s_pageRangeSelection;
			Text = _s_text;
			AlignX = _s_alignX;
			AlignY = _s_alignY;
			OffsetX = _s_OffsetX;
			OffsetY = _s_OffsetY;
			Unit = _s_Unit;
			RotationAngle = _s_rotationAngle;
			ZOrderForeground = _s_zOrderForeground;
			IgnoreHardMarginsOnPage = _s_ignoreHardMarginsOnPage;
			TextWrap = _s_textWrap;
			Family = _s_family;
			Size = _s_size;
			SizeUnit = _s_sizeUnit;
			Bold = _s_bold;
			Italic = _s_italic;
			Underline = _s_underline;
			TextColor = _s_textColor;
			BackgroundColor = _s_backColor;
			// Raised once with no name after all properties are restored, instead of once per
			// property.
			OnPropertyChanged();
		}

		/// <summary>
		/// Sets the flag before closing, because closing the drop-down triggers Popup_Closed, which
		/// reads ok.
		/// </summary>
		private void Ok_btn_Click(
            object sender,
            RoutedEventArgs e)
		{
			ok = true;
			WatermarkPickerCombo.IsDropDownOpen = false;
		}

		/// <summary>
		/// Leaves ok unchanged. Popup_Opened set it to false, so the close rolls back unless a key
		/// press in the popup set it to true.
		/// </summary>
		private void Cancel_btn_Click(
            object sender,
            RoutedEventArgs e)
		{
			WatermarkPickerCombo.IsDropDownOpen = false;
		}

		/// <summary>
		/// Every key press overwrites ok with the extension's answer, so only the result for the
		/// last key before closing decides whether Popup_Closed commits.
		/// </summary>
		private void Popup_PreviewKeyDown(
            object sender,
            KeyEventArgs e)
		{
			ok = sender.EnterKeyTest_WillPopupBeClosed( e);
		}

		/// <summary>
		/// Extends the editor's context menu with an "Add macros" submenu built from macroList and
		/// then AdditionalMacros.
		/// </summary>
		private void NameTemplate_edt_ContextMenuOpening(
            object sender,
            ContextMenuEventArgs e)
		{
			if( sender is RichTextBoxWithMacros rtbwm)
			{
				// Дополнительно проверка, чтобы не добавлять повторно (при нажатии правой и левой кнопок мыши вместо одного раза),
				// как показывает практика * rtbwm.ContextMenu.Opened старых значений не содержит, как и rtbwm.ContextMenu.IsOpen
				if( rtbwm.ContextMenu.Items.Count == 4)
				{
					var menuItem = new MenuItem { Header = _( "Add macros")};
					rtbwm.ContextMenu.Items.Add( menuItem);
					ContextMenuMacrosHelper.AddMacrosToContextMenu( menuItem.Items, macroList, OnMenuItemClick);
					if( AdditionalMacros.IsNullOrEmpty() == false)
					{
						ContextMenuMacrosHelper.AddMacrosToContextMenu( menuItem.Items, AdditionalMacros.ToArray(), OnMenuItemClick);
					}
				}
			}
		}

		/// <summary>
		/// Opens the button's context menu as a macro picker. The menu is filled on first use, then
		/// a synthetic right-button mouse-up on the button is sent through the input manager to
		/// open it.
		/// </summary>
		private void MacrosMenu_btn_Click(
            object sender,
            RoutedEventArgs e)
		{
			if( sender is Button btn)
			{
				// Does nothing when the menu is already open, so repeated clicks do not post
				// another mouse-up.
				if( btn.ContextMenu.IsOpen == false)
				{
					// The item count doubles as a "built" flag: an empty menu is filled once, and
					// later clicks reuse the existing items.
					if( btn.ContextMenu.Items.Count == 0)
					{
						ContextMenuMacrosHelper.AddMacrosToContextMenu( btn.ContextMenu.Items, macroList, OnMenuItemClick);
						if( AdditionalMacros.IsNullOrEmpty() == false)
						{
							ContextMenuMacrosHelper.AddMacrosToContextMenu( btn.ContextMenu.Items, AdditionalMacros.ToArray(), OnMenuItemClick);
						}
					}

					// Marks the click handled before routing the synthetic right-button release
					// with the button as its source. The framework's right-click handling then
					// opens the context menu as if the user had right-clicked.
					e.Handled = true;
					var mouseEvent = new MouseButtonEventArgs(
						Mouse.PrimaryDevice,
						Environment.TickCount,
						MouseButton.Right)
						{
							RoutedEvent = Mouse.MouseUpEvent,
							Source = sender
						};
					InputManager.Current.ProcessInput( mouseEvent);
				}
			}
		}

		/// <summary>
		/// Shared click handler for every macro item in both menus. Items whose Tag is not a string
		/// are ignored; for the others the macro text is converted by ReplaceToLocalPattern and
		/// inserted into the rich-text editor at the selection or caret.
		/// </summary>
		private void OnMenuItemClick(
            object sender,
            RoutedEventArgs e)
		{
			if( sender is MenuItem mi)
			{
				if( mi.Tag is string s)
				{
					RichText_edt.InsertMacroAtSelectionOrCaretPosition( s.ReplaceToLocalPattern());
				}
			}
		}

		/// <summary>
		/// Loads every setting from a watermark into the properties and then raises one
		/// PropertyChanged with no name. The wmr.font member is dereferenced without a check, so
		/// both wmr and its font are expected to be non-null.
		/// </summary>
		public void Set(
            Tp_TextWatermark wmr)
		{
			PageRange = wmr.pageRange;
			PageRangeSelection = wmr.pageRangeSelection;
			Text = wmr.template;
			AlignX = wmr.horPos;
			AlignY = wmr.verPos;
			OffsetX = wmr.horOffset;
			OffsetY = wmr.verOffset;
			Unit = wmr.units;
			RotationAngle = wmr.rotationAngle;
			ZOrderForeground = wmr.zOrderForeground;
			IgnoreHardMarginsOnPage = wmr.ignoreHardMarginsOnPage;
			TextWrap = wmr.textWrap;
			Family = wmr.font.family;
			// Rounds the stored size to a whole number, with halves going away from zero, e.g.
			// 10.5 becomes 11 and 12.49 becomes 12.
			Size = (int)Math.Round( wmr.font.size, MidpointRounding.AwayFromZero);
			SizeUnit = wmr.font.sizeUnit;
			Bold = wmr.font.IsBold;
			Italic = wmr.font.italic;
			Underline = wmr.font.underline;
			TextColor = Func.ToSolidColorBrush( wmr.font.color);
			BackgroundColor = Func.ToSolidColorBrush( wmr.backgroundColor);
			OnPropertyChanged();
		}

		/// <summary>
		/// Writes the properties back into an existing watermark object in place instead of
		/// building a new one; it mirrors Set field for field.
		/// </summary>
		public void Get(
            Tp_TextWatermark wmr)
		{
			wmr.pageRange = PageRange;
			wmr.pageRangeSelection = PageRangeSelection;
			wmr.template = Text;
			wmr.horPos = AlignX;
			wmr.verPos = AlignY;
			wmr.horOffset = OffsetX;
			wmr.verOffset = OffsetY;
			wmr.units = Unit;
			wmr.rotationAngle = RotationAngle;
			wmr.zOrderForeground = ZOrderForeground;
			wmr.ignoreHardMarginsOnPage = IgnoreHardMarginsOnPage;
			wmr.textWrap = TextWrap;
			wmr.font.family = Family;
			// Stores the integer Size, so a fractional font size loaded through Set comes back in
			// its rounded form.
			wmr.font.size = Size;
			wmr.font.sizeUnit = SizeUnit;
			// Bold is written through SetBold and read through IsBold in Set, whereas italic and
			// underline are plain fields.
			wmr.font.SetBold( Bold);
			wmr.font.italic = Italic;
			wmr.font.underline = Underline;
			// Colours leave as the packed unsigned value produced by ToUint, the form Set converts
			// back from with Func.ToSolidColorBrush.
			wmr.font.color = TextColor.Color.ToUint();
			wmr.backgroundColor = BackgroundColor.Color.ToUint();
		}
	}
}
