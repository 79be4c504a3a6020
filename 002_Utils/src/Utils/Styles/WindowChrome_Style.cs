using System;
using System.Windows;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Shell;

namespace Utils.Styles
{
	/// <summary>
	/// The custom window frame the program's windows share; RichMsgBox sizes itself by its
	/// caption height and borders. The program sets the colours, caption height, borders and icon
	/// on Instance, then Setup gives a window the frame with a copy of those values: a caption in
	/// CaptionBrush with the icon, the title (or CustomCaptionText) and the caption buttons the
	/// kind of window has (WindowChrome_Style.xaml), and a border in BorderBrushActive or
	/// BorderBrushInactive as the window is active or not.
	/// </summary>
	public partial class WindowChrome_Style
	{
		/// <summary>
		/// Main: help, minimize, maximize and close; Normal: minimize, maximize and close; Dialog
		/// and ChildDialog: close; Fit2Text: close, sized to its content. MainWindow is Main.
		/// </summary>
		public enum WindowKind { Main, Dialog, ChildDialog, Fit2Text, Normal, MainWindow = Main }

		public enum WindowStyle { Default }

		public static WindowChrome_Style Instance { get; } = new WindowChrome_Style();

		public double CaptionHeight { get; set; } = SystemParameters.WindowCaptionHeight;
		public Thickness BorderThickness { get; set; } = new Thickness(SystemParameters.ThinVerticalBorderWidth, SystemParameters.ThinHorizontalBorderHeight, SystemParameters.ThinVerticalBorderWidth, SystemParameters.ThinHorizontalBorderHeight);
		public SolidColorBrush BorderBrushActive { get; set; }
		public SolidColorBrush BorderBrushInactive { get; set; }
		public SolidColorBrush CaptionBrush { get; set; } = SystemColors.ActiveCaptionBrush;
		/// <summary>Shows the window's title in the caption in place of the plain text; null for the plain text.</summary>
		public DataTemplate CustomCaptionText { get; set; }
		public ImageSource IconSource { get; set; }
		public Thickness IconMargin { get; set; }

		/// <summary>Raised when the help button of a main window's caption is clicked.</summary>
		public event RoutedEventHandler OnHelpClick;

		public WindowKind Kind { get; private set; }
		public Visibility HelpButtonVisibility => Kind == WindowKind.Main ? Visibility.Visible : Visibility.Collapsed;
		public Visibility MinimizeButtonVisibility => Kind == WindowKind.Main || Kind == WindowKind.Normal ? Visibility.Visible : Visibility.Collapsed;
		public Visibility MaximizeButtonVisibility => MinimizeButtonVisibility;

		public static readonly RoutedCommand HelpCommand = new RoutedCommand("Help", typeof(WindowChrome_Style));

		/// <summary>The values a window was given by Setup; its frame template binds to them.</summary>
		public static readonly DependencyProperty SettingsProperty =
			DependencyProperty.RegisterAttached("Settings", typeof(WindowChrome_Style), typeof(WindowChrome_Style), new PropertyMetadata(null));
		public static WindowChrome_Style GetSettings(DependencyObject d) { return (WindowChrome_Style)d.GetValue(SettingsProperty); }
		public static void SetSettings(DependencyObject d, WindowChrome_Style value) { d.SetValue(SettingsProperty, value); }

		static ResourceDictionary templates;
		static ResourceDictionary Templates
		{
			get { return templates ?? (templates = (ResourceDictionary)Application.LoadComponent(new Uri("/FCUtils;component/src/utils/styles/windowchrome_style.xaml", UriKind.Relative))); }
		}

		/// <summary>Gives the window the frame of its kind, with the values set here now.</summary>
		public void Setup(Window window, WindowKind kind, WindowStyle style = WindowStyle.Default)
		{
			var settings = (WindowChrome_Style)MemberwiseClone();
			settings.OnHelpClick = null;
			settings.Kind = kind;
			bool first = GetSettings(window) == null;
			SetSettings(window, settings);

			WindowChrome.SetWindowChrome(window, new WindowChrome
			{
				CaptionHeight = CaptionHeight,
				ResizeBorderThickness = BorderThickness,
				GlassFrameThickness = new Thickness(0),
				CornerRadius = new CornerRadius(0),
				UseAeroCaptionButtons = false,
			});
			window.Template = (System.Windows.Controls.ControlTemplate)Templates["WindowChrome_Template"];
			if (kind == WindowKind.Fit2Text)
			{
				window.SizeToContent = SizeToContent.WidthAndHeight;
				window.ResizeMode = ResizeMode.NoResize;
			}
			if (!first)
				return;

			window.CommandBindings.Add(new CommandBinding(SystemCommands.CloseWindowCommand, (s, e) => SystemCommands.CloseWindow(window)));
			window.CommandBindings.Add(new CommandBinding(SystemCommands.MinimizeWindowCommand, (s, e) => SystemCommands.MinimizeWindow(window)));
			window.CommandBindings.Add(new CommandBinding(SystemCommands.MaximizeWindowCommand, (s, e) =>
			{
				if (window.WindowState == WindowState.Maximized)
					SystemCommands.RestoreWindow(window);
				else
					SystemCommands.MaximizeWindow(window);
			}));
			window.CommandBindings.Add(new CommandBinding(HelpCommand, (s, e) => Instance.OnHelpClick?.Invoke(window, new RoutedEventArgs())));
			window.Activated += (s, e) => { var b = GetSettings(window)?.BorderBrushActive; if (b != null) window.BorderBrush = b; };
			window.Deactivated += (s, e) => { var b = GetSettings(window)?.BorderBrushInactive; if (b != null) window.BorderBrush = b; };
		}

		/// <summary>Gives a window that has the frame (or else one with Instance's values) the frame of another kind.</summary>
		public static void ToggleWindowKind(Window window, WindowKind kind)
		{
			(GetSettings(window) ?? Instance).Setup(window, kind);
		}
	}
}
