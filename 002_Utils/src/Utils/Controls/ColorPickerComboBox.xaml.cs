/*
 * A drop-down color picker built around a templated ComboBox. SelectedColor is split into Red,
 * Green, Blue and Alpha properties. Each change to those rebuilds ColorBrush and raises a blanket
 * PropertyChanged, so the preview updates live. On Loaded, the template's palette grid is filled
 * with clickable swatches. Opening the popup saves SelectedColor and clears the ok flag. The OK
 * button, the Enter-key test, a swatch click without a button bar, or a hidden button bar can set
 * ok. On closing, ok decides whether the components are committed to SelectedColor and
 * ValueChanged is invoked, or the saved color is restored.
 */
using System;
using System.Windows;
using System.Windows.Media;
using System.ComponentModel;
using System.Windows.Input;
using System.Windows.Controls;
using System.Windows.Shapes;
using Utils.Gfx;



namespace Utils.Controls
{
	/// <summary>
	/// Interaction logic for ColorPickerComboBox.xaml
	/// </summary>
	public partial class ColorPickerComboBox : UserControl, INotifyPropertyChanged
	{
		protected virtual void OnPropertyChanged(string propertyName) => PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
		public event PropertyChangedEventHandler PropertyChanged;



		/// <summary>
		/// Set up in UserControl_Loaded with the ComboBox and the names of its popup and drop-down
		/// grid.
		/// </summary>
		private ComboBoxPickerHelper cbp = new ComboBoxPickerHelper();



		/// <summary>
		/// These three template parts are looked up in UserControl_Loaded and stay null before
		/// that.
		/// </summary>
		private Grid mainColors;
		private Grid dropDown;
		private Rectangle SelectedColor_rct;

		/// <summary>
		/// Forty-eight ARGB values, one per cell of the Rows x Cols main grid, consumed row by row;
		/// cells past the end would get black.
		/// </summary>
		private uint[] predefinedPalette = new[]
		{
			0xFFFF8080, 0xFFFFFF80, 0xFF80FF80, 0xFF00FF80, 0xFF80FFFF, 0xFF0080FF, 0xFFFF80C0, 0xFFFF80FF,
			0xFFFF0000, 0xFFFFFF00, 0xFF80FF00, 0xFF00FF40, 0xFF00FFFF, 0xFF0080C0, 0xFF8080C0, 0xFFFF00FF,
			0xFF804040, 0xFFFF8040, 0xFF00FF00, 0xFF008080, 0xFF004080, 0xFF8080FF, 0xFF800040, 0xFFFF0080,
			0xFF800000, 0xFFFF8000, 0xFF008000, 0xFF008040, 0xFF0000FF, 0xFF0000A0, 0xFF800080, 0xFF8000FF,
			0xFF400000, 0xFF804000, 0xFF004000, 0xFF004040, 0xFF000080, 0xFF000040, 0xFF400040, 0xFF400080,
			0xFF000000, 0xFF808000, 0xFF808040, 0xFF808080, 0xFF408080, 0xFFC0C0C0, 0xFF400040, 0xFFFFFFFF,
		};
		/// <summary>
		/// Extra swatch row placed in grid row 7, one column per entry; entries whose alpha is
		/// below 255 get a chessboard underlay.
		/// </summary>
		private uint[] predefinedPalette1 = new[]
		{
			0xFF000000, 0xFF282828, 0xFF505050, 0xFF787878, 0xFFA0A0A0, 0xFFC8C8C8, 0xFFFFFFFF, 0x00FFFFFFu,
		};
		private const int Cols = 8;
		private const int Rows = 6;
		/// <summary>
		/// Decides on popup close whether the edited components are committed (true) or the saved
		/// color is restored (false).
		/// </summary>
		bool ok = false;
		/// <summary>
		/// Copy of SelectedColor taken when the popup opens, used to undo edits on cancel.
		/// </summary>
		Color _s_SelectedColor;



		#region dependency properties

		public static readonly DependencyProperty SelectedColorProperty = DependencyProperty.Register(
					"SelectedColor", typeof(Color), typeof(ColorPickerComboBox),
					new UIPropertyMetadata(0xFF000000u.ToColor(), SelectedColorChangedCallback));
		/// <summary>
		/// Only a Color value is acted on; it is pushed into the four channel properties, which in
		/// turn rebuild ColorBrush.
		/// </summary>
		private static void SelectedColorChangedCallback(DependencyObject o, DependencyPropertyChangedEventArgs e)
		{
			ColorPickerComboBox _this = o as ColorPickerComboBox;
			if (_this != null && e.NewValue is Color)
			{
				_this.SetSelectedColor();
			}
		}
		public Color SelectedColor
		{
			get { return (Color)GetValue(SelectedColorProperty); }
			set { SetValue(SelectedColorProperty, value); }
		}



		public static readonly DependencyProperty DefaultColorProperty = DependencyProperty.Register(
					"DefaultColor", typeof(Color), typeof(ColorPickerComboBox),
					new UIPropertyMetadata(0xFF000000u.ToColor()));
		public Color DefaultColor
		{
			get { return (Color)GetValue(DefaultColorProperty); }
			set { SetValue(DefaultColorProperty, value); }
		}



		public static readonly DependencyProperty ColorBrushProperty = DependencyProperty.Register(
					"ColorBrush", typeof(SolidColorBrush), typeof(ColorPickerComboBox),
					new UIPropertyMetadata(new SolidColorBrush(0xFF000000u.ToColor())));
		public SolidColorBrush ColorBrush
		{
			get { return (SolidColorBrush)GetValue(ColorBrushProperty); }
			set { SetValue(ColorBrushProperty, value); }
		}



		public static readonly DependencyProperty RedProperty = DependencyProperty.Register(
					"Red", typeof(byte), typeof(ColorPickerComboBox),
					new UIPropertyMetadata((byte)0, RGBAChangedCallback));
		public static readonly DependencyProperty GreenProperty = DependencyProperty.Register(
					"Green", typeof(byte), typeof(ColorPickerComboBox),
					new UIPropertyMetadata((byte)0, RGBAChangedCallback));
		public static readonly DependencyProperty BlueProperty = DependencyProperty.Register(
					"Blue", typeof(byte), typeof(ColorPickerComboBox),
					new UIPropertyMetadata((byte)0, RGBAChangedCallback));
		public static readonly DependencyProperty AlphaProperty = DependencyProperty.Register(
					"Alpha", typeof(byte), typeof(ColorPickerComboBox),
					new UIPropertyMetadata((byte)255, RGBAChangedCallback));

		/// <summary>
		/// Each channel setter lands here, and the brush is rebuilt from all four current values.
		/// When SetSelectedColor changes several channels, intermediate brushes mix old and new
		/// channels until the last one is set.
		/// </summary>
		private static void RGBAChangedCallback(DependencyObject o, DependencyPropertyChangedEventArgs e)
		{
			ColorPickerComboBox _this = o as ColorPickerComboBox;
			if (_this != null && e.NewValue is byte)
			{
				_this.ColorBrush = new SolidColorBrush(Color.FromArgb(_this.Alpha, _this.Red, _this.Green, _this.Blue));
				// An empty name notifies bindings that every property may have changed.
				_this.OnPropertyChanged("");
			}
		}

		public byte Red
		{
			get { return (byte)GetValue(RedProperty); }
			set { SetValue(RedProperty, value); }
		}
		public byte Green
		{
			get { return (byte)GetValue(GreenProperty); }
			set { SetValue(GreenProperty, value); }
		}
		public byte Blue
		{
			get { return (byte)GetValue(BlueProperty); }
			set { SetValue(BlueProperty, value); }
		}
		public byte Alpha
		{
			get { return (byte)GetValue(AlphaProperty); }
			set { SetValue(AlphaProperty, value); }
		}



		public static readonly DependencyProperty HexColorProperty = DependencyProperty.Register(
					"HexColor", typeof(string), typeof(ColorPickerComboBox),
					new UIPropertyMetadata(string.Empty));
		public string HexColor
		{
			get { return (string)GetValue(HexColorProperty); }
			set { SetValue(HexColorProperty, value); }
		}



		public static readonly DependencyProperty ButtonBarVisibilityProperty = DependencyProperty.Register(
					"ButtonBarVisibility", typeof(Visibility), typeof(ColorPickerComboBox),
					new UIPropertyMetadata(Visibility.Visible));
		public Visibility ButtonBarVisibility
		{
			get { return (Visibility)GetValue(ButtonBarVisibilityProperty); }
			set { SetValue(ButtonBarVisibilityProperty, value); }
		}



		public static readonly DependencyProperty HexColorTextVisibilityProperty = DependencyProperty.Register(
					"HexColorTextVisibility", typeof(Visibility), typeof(ColorPickerComboBox),
					new UIPropertyMetadata(Visibility.Visible));
		public Visibility HexColorTextVisibility
		{
			get { return (Visibility)GetValue(HexColorTextVisibilityProperty); }
			set { SetValue(HexColorTextVisibilityProperty, value); }
		}



		public static readonly DependencyProperty ComboBox_Static_BorderProperty = DependencyProperty.Register(
					"ComboBox_Static_Border", typeof(SolidColorBrush), typeof(ColorPickerComboBox),
					new PropertyMetadata(new SolidColorBrush(0xFFACACACu.ToColor())));
		public SolidColorBrush ComboBox_Static_Border
		{
			get { return (SolidColorBrush)GetValue(ComboBox_Static_BorderProperty); }
			set { SetValue(ComboBox_Static_BorderProperty, value); }
		}



		public static readonly DependencyProperty ComboBox_Static_GlyphProperty = DependencyProperty.Register(
					"ComboBox_Static_Glyph", typeof(SolidColorBrush), typeof(ColorPickerComboBox),
					new PropertyMetadata(new SolidColorBrush(0xFF606060u.ToColor())));
		public SolidColorBrush ComboBox_Static_Glyph
		{
			get { return (SolidColorBrush)GetValue(ComboBox_Static_GlyphProperty); }
			set { SetValue(ComboBox_Static_GlyphProperty, value); }
		}



		public static readonly DependencyProperty ComboBox_Static_BackgroundProperty = DependencyProperty.Register(
					"ComboBox_Static_Background", typeof(LinearGradientBrush), typeof(ColorPickerComboBox),
					new PropertyMetadata(
						new LinearGradientBrush(0xFFF0F0F0u.ToColor(), 0xFFE5E5E5u.ToColor(), new Point(0, 1), new Point(0, 0))));
		public LinearGradientBrush ComboBox_Static_Background
		{
			get { return (LinearGradientBrush)GetValue(ComboBox_Static_BackgroundProperty); }
			set { SetValue(ComboBox_Static_BackgroundProperty, value); }
		}



		/// <summary>
		/// Stores a handler as a dependency property instead of an event. It is called after a
		/// committed close with the popup as sender and null arguments.
		/// </summary>
		public static readonly DependencyProperty ValueChangedProperty = DependencyProperty.Register(
					"ValueChanged", typeof(RoutedEventHandler), typeof(ColorPickerComboBox),
					new PropertyMetadata(null));
		public RoutedEventHandler ValueChanged
		{
			get { return (RoutedEventHandler)GetValue(ValueChangedProperty); }
			set { SetValue(ValueChangedProperty, value); }
		}



		#endregion


		/// <summary>
		/// Converts SelectedColor to a packed uint and reads each channel with the Rgb helpers. A
		/// channel whose value does not change fires no callback.
		/// </summary>
		void SetSelectedColor()
		{
			uint Bgra = SelectedColor.ToUint();
			Red = Rgb.GetRed8_BGR(Bgra);
			Green = Rgb.GetGreen8(Bgra);
			Blue = Rgb.GetBlue8_BGR(Bgra);
			Alpha = Rgb.GetAlpha8(Bgra);
		}



		public ColorPickerComboBox()
		{
			InitializeComponent();
		}



		/// <summary>
		/// Rows and swatches are added only when the grid has no column definitions. This keeps a
		/// repeated Loaded event from duplicating the palette.
		/// </summary>
		private void UserControl_Loaded(object sender, RoutedEventArgs e)
		{
			cbp.Set(ColorPickerCombo, "Popup", "DropDown_grd");
			mainColors = ColorPickerCombo.Template.FindName("MainColors_grd", ColorPickerCombo) as Grid;
			dropDown = ColorPickerCombo.Template.FindName("DropDown_grd", ColorPickerCombo) as Grid;
			SelectedColor_rct = ColorPickerCombo.Template.FindName("SelectedColor_rct", ColorPickerCombo) as Rectangle;

			// Without the palette grid, nothing is built and the component sync at the end is
			// skipped as well.
			if (mainColors == null) return;
			if (mainColors.ColumnDefinitions.IsEmpty())
			{
				for (int col = 0; col < Cols; col++)
					mainColors.ColumnDefinitions.Add(new ColumnDefinition() { Width = new GridLength(19) });
				// Rows + 2 gives eight rows: six palette rows of 19, row 6 as a 9-high gap (row ==
				// Rows), and row 7 for the second palette.
				for (int row = 0; row < Rows + 2; row++)
					mainColors.RowDefinitions.Add(new RowDefinition() { Height = new GridLength(row == Rows ? 9 : 19) });

				// Taken from the ComboBox resources; if the key holds no SolidColorBrush, the
				// swatches get a null stroke.
				SolidColorBrush BorderColorBrush = ColorPickerCombo.Resources["BorderColorBrush"] as SolidColorBrush;
				// p walks the main palette row-major, so cell (row 2, col 3) takes entry 2 * 8 + 3
				// = 19.
				int p = 0;
				for (int row = 0; row < Rows; row++)
				{
					for (int col = 0; col < Cols; col++)
					{
						Rectangle Element = new Rectangle()
						{
							Fill = new SolidColorBrush(p >= predefinedPalette.Length ? 0xFF000000u.ToColor() : predefinedPalette[p].ToColor()),
							Stroke = BorderColorBrush,
							Height = 16,
							Width = 16,
							Margin = new Thickness(3, 3, 0, 0),
						};
						Element.PreviewMouseDown += PaletteElement_PreviewMouseDown;
						Grid.SetRow(Element, row);
						Grid.SetColumn(Element, col);
						mainColors.Children.Add(Element);
						p++;
					}
				}
				// The extra palette has exactly Cols entries here; more entries would need columns
				// the grid does not define.
				for (int col = 0; col < predefinedPalette1.Length; col++)
				{
					// The chessboard rectangle is added before the color rectangle in the same
					// cell, so it draws underneath and shows through a translucent swatch. It has
					// no click handler.
					if (Rgb.GetAlpha8(predefinedPalette1[col]) < 255)
					{
						Rectangle ElementChessBoard = new Rectangle()
						{
							Fill = new ImageBrush()
							{
								Stretch = Stretch.None,
								TileMode = TileMode.Tile,
								Viewport = new Rect(0, 0, 16, 16),
								ViewportUnits = BrushMappingMode.Absolute,
								ImageSource = ColorPickerCombo.Resources["ChessBoardTile_drimg"] as DrawingImage,
							},
							Stroke = BorderColorBrush,
							Height = 16,
							Width = 16,
							Margin = new Thickness(3, 3, 0, 0),
						};
						Grid.SetRow(ElementChessBoard, 7);
						Grid.SetColumn(ElementChessBoard, col);
						mainColors.Children.Add(ElementChessBoard);
					}
					Rectangle Element = new Rectangle()
					{
						Fill = new SolidColorBrush(predefinedPalette1[col].ToColor()),
						Stroke = BorderColorBrush,
						Height = 16,
						Width = 16,
						Margin = new Thickness(3, 3, 0, 0),
					};
					Element.PreviewMouseDown += PaletteElement_PreviewMouseDown;
					Grid.SetRow(Element, 7);
					Grid.SetColumn(Element, col);
					mainColors.Children.Add(Element);
				}
			}

			// Runs on every Loaded so the channel properties and brush match SelectedColor even
			// when the grid already existed.
			SetSelectedColor();
		}



		/// <summary>
		/// The three appearance brushes are copied into the resources only when the template is
		/// applied; later changes to those properties are not copied.
		/// </summary>
		public override void OnApplyTemplate()
		{
			Resources["NormalBorder"] = ComboBox_Static_Border;
			Resources["NormalBackground"] = ComboBox_Static_Background;
			Resources["NormalGlyph"] = ComboBox_Static_Glyph;
		}



		/// <summary>
		/// Each opening starts as a cancel unless something sets ok. Without a button bar there is
		/// no OK or Cancel, so ok is set at once and dropDown row 1 is collapsed to zero height.
		/// </summary>
		private void Popup_Opened(object sender, EventArgs e)
		{
			ok = false;
			_s_SelectedColor = SelectedColor;
			if (ButtonBarVisibility != Visibility.Visible)
			{
				ok = true;
				dropDown.RowDefinitions[1].Height = new GridLength(0);
			}
		}



		/// <summary>
		/// On cancel, SetSelectedColor is called explicitly. Restoring an unchanged SelectedColor
		/// fires no change callback, yet the channels may have been edited by swatch clicks.
		/// </summary>
		private void Popup_Closed(object sender, EventArgs e)
		{
			if (ok == false)
			{
				SelectedColor = _s_SelectedColor;
				SetSelectedColor();
			}
			else
			{
				// Commits the channels edited in the popup; ColorBrush is rebuilt from the
				// committed color.
				SelectedColor = Color.FromArgb(Alpha, Red, Green, Blue);
				ColorBrush = new SolidColorBrush(SelectedColor);
				ValueChanged?.Invoke(sender, null);
			}
		}



		/// <summary>
		/// ok must be set before closing, because closing raises Popup_Closed, which reads the
		/// flag.
		/// </summary>
		private void Ok_btn_Click(object sender, RoutedEventArgs e)
		{
			ok = true;
			ColorPickerCombo.IsDropDownOpen = false;
		}



		private void Cancel_btn_Click(object sender, RoutedEventArgs e)
		{
			ColorPickerCombo.IsDropDownOpen = false;
		}



		/// <summary>
		/// Every key press overwrites ok with this test's result, so a later key can undo an
		/// earlier true.
		/// </summary>
		private void Popup_PreviewKeyDown(object sender, KeyEventArgs e)
		{
			ok = Func.EnterKeyTest_WillPopupBeClosed(sender, e);
		}



		/// <summary>
		/// Changes only the channel properties, so the preview updates while SelectedColor stays as
		/// it was until the popup closes with ok set. The cast holds because only solid-color
		/// swatches are wired to this handler.
		/// </summary>
		private void PaletteElement_PreviewMouseDown(object sender, MouseButtonEventArgs e)
		{
			Rectangle element = sender as Rectangle;
			if (element != null)
			{
				uint clr = ((SolidColorBrush)element.Fill).Color.ToUint();
				Red = Rgb.GetRed8_BGR(clr);
				Green = Rgb.GetGreen8(clr);
				Blue = Rgb.GetBlue8_BGR(clr);
				Alpha = Rgb.GetAlpha8(clr);
				// Without a button bar, a click is the final choice and closes the popup as a
				// commit.
				if (ButtonBarVisibility != Visibility.Visible)
				{
					ok = true;
					ColorPickerCombo.IsDropDownOpen = false;
				}
			}
		}
	}
}
