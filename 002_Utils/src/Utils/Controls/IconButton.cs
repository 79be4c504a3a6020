using System.Windows;
using System.Windows.Controls;

namespace Utils.Controls
{
	/// <summary>
	/// A button with an icon above its content (IconLocation Top) or beside it (Center), drawn
	/// by IconTemplate, and by IconTemplateHot, IconTemplatePressed and IconTemplateDisabled while
	/// the pointer is over it, it is pressed or it is disabled (IconTemplate where one is not set).
	/// </summary>
	public class IconButton : Button
	{
		static ResourceDictionary templates;
		public enum Location { Top, Center }

		public static readonly DependencyProperty IconLocationProperty = DependencyProperty.Register(nameof(IconLocation), typeof(Location), typeof(IconButton), new PropertyMetadata(Location.Top));
		public Location IconLocation
		{
			get { return (Location)GetValue(IconLocationProperty); }
			set { SetValue(IconLocationProperty, value); }
		}

		public static readonly DependencyProperty VerticalIconAlignmentProperty = DependencyProperty.Register(nameof(VerticalIconAlignment), typeof(VerticalAlignment), typeof(IconButton), new PropertyMetadata(VerticalAlignment.Center));
		public VerticalAlignment VerticalIconAlignment
		{
			get { return (VerticalAlignment)GetValue(VerticalIconAlignmentProperty); }
			set { SetValue(VerticalIconAlignmentProperty, value); }
		}

		public static readonly DependencyProperty IconMarginProperty = DependencyProperty.Register(nameof(IconMargin), typeof(Thickness), typeof(IconButton), new PropertyMetadata(new Thickness()));
		public Thickness IconMargin
		{
			get { return (Thickness)GetValue(IconMarginProperty); }
			set { SetValue(IconMarginProperty, value); }
		}

		public static readonly DependencyProperty IconTemplateProperty = RegisterIcon(nameof(IconTemplate));
		public DataTemplate IconTemplate
		{
			get { return (DataTemplate)GetValue(IconTemplateProperty); }
			set { SetValue(IconTemplateProperty, value); }
		}

		public static readonly DependencyProperty IconTemplateHotProperty = RegisterIcon(nameof(IconTemplateHot));
		public DataTemplate IconTemplateHot
		{
			get { return (DataTemplate)GetValue(IconTemplateHotProperty); }
			set { SetValue(IconTemplateHotProperty, value); }
		}

		public static readonly DependencyProperty IconTemplatePressedProperty = RegisterIcon(nameof(IconTemplatePressed));
		public DataTemplate IconTemplatePressed
		{
			get { return (DataTemplate)GetValue(IconTemplatePressedProperty); }
			set { SetValue(IconTemplatePressedProperty, value); }
		}

		public static readonly DependencyProperty IconTemplateDisabledProperty = RegisterIcon(nameof(IconTemplateDisabled));
		public DataTemplate IconTemplateDisabled
		{
			get { return (DataTemplate)GetValue(IconTemplateDisabledProperty); }
			set { SetValue(IconTemplateDisabledProperty, value); }
		}

		static readonly DependencyPropertyKey CurrentIconTemplatePropertyKey = DependencyProperty.RegisterReadOnly(nameof(CurrentIconTemplate), typeof(DataTemplate), typeof(IconButton), new PropertyMetadata(null));
		/// <summary>The icon of the button's present state, which the template shows.</summary>
		public DataTemplate CurrentIconTemplate => (DataTemplate)GetValue(CurrentIconTemplatePropertyKey.DependencyProperty);

		static DependencyProperty RegisterIcon(string name)
		{
			return DependencyProperty.Register(name, typeof(DataTemplate), typeof(IconButton), new PropertyMetadata(null, (d, e) => ((IconButton)d).UpdateIcon()));
		}

		public IconButton()
		{
			if (templates == null)
				templates = (ResourceDictionary)Application.LoadComponent(new System.Uri("/FCUtils;component/src/utils/controls/iconbutton.xaml", System.UriKind.Relative));
			Template = (ControlTemplate)templates["IconButton_Template"];
			Background = System.Windows.Media.Brushes.Transparent;
			BorderBrush = System.Windows.Media.Brushes.Transparent;
			BorderThickness = new Thickness(1);
			Padding = new Thickness(4);
		}

		protected override void OnPropertyChanged(DependencyPropertyChangedEventArgs e)
		{
			base.OnPropertyChanged(e);
			if (e.Property == IsMouseOverProperty || e.Property == IsPressedProperty || e.Property == IsEnabledProperty)
				UpdateIcon();
		}

		void UpdateIcon()
		{
			DataTemplate t = !IsEnabled ? IconTemplateDisabled : IsPressed ? IconTemplatePressed : IsMouseOver ? IconTemplateHot : null;
			SetValue(CurrentIconTemplatePropertyKey, t ?? IconTemplate);
		}
	}
}
