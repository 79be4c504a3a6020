/*
 * Extends a text box with a button and an inner text box that come from its control template.
 * Until the Loaded handler runs, both references are null. After that, TextPadding adds the
 * button's width and margins to the right padding. An empty-name PropertyChanged notification then
 * makes bindings re-read every property, including TextPadding.
 */
using System.Windows;
using System.Windows.Controls;
using System.ComponentModel;



namespace Utils.Controls
{
    /// <summary>
    /// Interaction logic for ButtonedTextBox.xaml
    /// </summary>
    public partial class ButtonedTextBox : TextBox, INotifyPropertyChanged
    {
        protected virtual void OnPropertyChanged(string propertyName) => PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        public event PropertyChangedEventHandler PropertyChanged;



        private Button Icon_btn;



        public TextBox InnerTextBox { get; protected set; }



        public static readonly DependencyProperty IconProperty = DependencyProperty.Register(
            "Icon", typeof(Image), typeof(ButtonedTextBox), new PropertyMetadata());
        public Image Icon
        {
            get { return (Image)GetValue(IconProperty); }
            set { SetValue(IconProperty, value); }
        }



        public Thickness TextPadding
        {
            get
            {
                // Example: Padding.Right 2, button margins 1 and 1, ActualWidth 20 gives a right
                // padding of 2 + 1 + 20 + 1 = 24.
                if (Icon_btn == null) return this.Padding;
                else return new Thickness(
                    this.Padding.Left,
                    this.Padding.Top,
                    this.Padding.Right + Icon_btn.Margin.Left + Icon_btn.ActualWidth + Icon_btn.Margin.Right,
                    this.Padding.Bottom);
            }
        }



        public ButtonedTextBox()
        {
            InitializeComponent();
        }

        private void TextBox_Loaded(object sender, RoutedEventArgs e)
        {
            Icon_btn = this.Template.FindName("Icon_btn", this) as Button;
            InnerTextBox = this.Template.FindName("Inner_edt", this) as TextBox;
            // An empty property name tells bindings that all properties changed, so TextPadding is
            // re-read now that the button's size is known.
            OnPropertyChanged("");
        }
    }
}
