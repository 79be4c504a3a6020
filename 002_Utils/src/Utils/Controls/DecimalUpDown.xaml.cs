/*
 * A numeric spin control for decimal values: a templated TextBox shows Value through FormatString,
 * and up/down RepeatButtons, arrow keys, Page keys and the mouse wheel change it by Step. Every
 * change to Value, Minimum or Maximum runs ValueChangedCallback, which pulls Value back into range
 * and raises PropertyChanged so bindings to the button enabled flags and arrow brushes can
 * refresh. OnApplyTemplate must run before any input handling, because it looks up the named
 * template parts, wires their events and creates the Text binding with the FormatStringConverter
 * that turns typed text back into a number.
 */
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Input;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Media;
using System.Globalization;

namespace Utils.Controls
{
    public partial class DecimalUpDown : Control, INotifyPropertyChanged
    {
        /// <summary>
        /// Set only in OnApplyTemplate, so it is null until the template has been applied.
        /// </summary>
        TextBox Text_txt;

        public DecimalUpDown()
        {
            InitializeComponent();
        }

        public event PropertyChangedEventHandler PropertyChanged;

        protected virtual void OnPropertyChanged(string propertyName)
        {
            var handler = this.PropertyChanged;
            if (handler != null)
                handler(this, new PropertyChangedEventArgs(propertyName));
        }

        public TextAlignment TextAlignment
        {
            get { return (TextAlignment)GetValue(TextAlignmentProperty); }
            set { SetValue(TextAlignmentProperty, value); }
        }

        public static readonly DependencyProperty TextAlignmentProperty =
            DependencyProperty.Register("TextAlignment", typeof(TextAlignment), typeof(DecimalUpDown), new UIPropertyMetadata(TextAlignment.Right));

        public string FormatString
        {
            get { return (string)GetValue(FormatStringProperty); }
            set { SetValue(FormatStringProperty, value); }
        }

        public static readonly DependencyProperty FormatStringProperty =
            DependencyProperty.Register("FormatString", typeof(string), typeof(DecimalUpDown), new UIPropertyMetadata(string.Empty));

        /// <summary>
        /// When true, out-of-range values are clamped to the nearest bound and the arrows stop at
        /// the ends; when false, ClipValue wraps them to the opposite bound instead.
        /// </summary>
        public bool ClipValueToMinMax
        {
            get { return (bool)GetValue(ClipValueToMinMaxProperty); }
            set { SetValue(ClipValueToMinMaxProperty, value); }
        }

        public static readonly DependencyProperty ClipValueToMinMaxProperty =
            DependencyProperty.Register("ClipValueToMinMax", typeof(bool), typeof(DecimalUpDown), new UIPropertyMetadata(true));

        public decimal Maximum
        {
            get { return (decimal)GetValue(MaximumProperty); }
            set { SetValue(MaximumProperty, value); }
        }

        /// <summary>
        /// Shares ValueChangedCallback with Value and Minimum, so narrowing the range re-clips the
        /// current Value at once.
        /// </summary>
        public static readonly DependencyProperty MaximumProperty =
            DependencyProperty.Register("Maximum", typeof(decimal), typeof(DecimalUpDown),
            new UIPropertyMetadata(decimal.MaxValue, ValueChangedCallback));

        public decimal Minimum
        {
            get { return (decimal)GetValue(MinimumProperty); }
            set { SetValue(MinimumProperty, value); }
        }

        public static readonly DependencyProperty MinimumProperty =
            DependencyProperty.Register("Minimum", typeof(decimal), typeof(DecimalUpDown),
            new UIPropertyMetadata(decimal.MinValue, ValueChangedCallback));

        public decimal Value
        {
            get { return (decimal)GetValue(ValueProperty); }
            // SetCurrentValue changes the value without replacing a binding set on Value, so
            // stepping and clipping still flow back to a bound source.
            set { SetCurrentValue(ValueProperty, value); }
        }

        public static readonly DependencyProperty ValueProperty =
            DependencyProperty.Register("Value", typeof(decimal), typeof(DecimalUpDown),
            new UIPropertyMetadata(0m, ValueChangedCallback));

        private static void ValueChangedCallback(DependencyObject o, DependencyPropertyChangedEventArgs e)
        {
            DecimalUpDown du = o as DecimalUpDown;
            if (du != null && e.NewValue is decimal)
            {
                du.ClipValue();

                // An empty property name tells listeners that all properties changed, which covers
                // the derived IsUpBtnEnabled, IsDownBtnEnabled and path fills.
                du.OnPropertyChanged("");
            }
        }

        /// <summary>
        /// Assigning Value here re-enters ValueChangedCallback, and the second pass finds Value
        /// inside the range and stops. Example with Minimum 0 and Maximum 10: Value 12 becomes 10
        /// when clipping, or 0 when ClipValueToMinMax is false.
        /// </summary>
        private void ClipValue()
        {
            if (Value > Maximum)
            {
                Value = ClipValueToMinMax ? Maximum : Minimum;
            }
            else if (Value < Minimum)
            {
                Value = ClipValueToMinMax ? Minimum : Maximum;
            }
        }

        public decimal Step
        {
            get { return (decimal)GetValue(StepProperty); }
            set { SetValue(StepProperty, value); }
        }

        public static readonly DependencyProperty StepProperty =
            DependencyProperty.Register("Step", typeof(decimal), typeof(DecimalUpDown), new UIPropertyMetadata(1m));
        #region FormatStringConverter

        /// <summary>
        /// Bridges Value and the TextBox text, reading FormatString from the owning control on
        /// every conversion, so a format change applies on the next update.
        /// </summary>
        public class FormatStringConverter : IValueConverter
        {
            DecimalUpDown c;
            public FormatStringConverter(DecimalUpDown c)
            {
                this.c = c;
            }

            public object Convert(object value, Type TargetType, object parameter, CultureInfo culture)
            {
                // With no format the decimal passes through and the binding turns it into text by
                // its own rules.
                if (c.FormatString.IsNullOrEmpty())
                {
                    return value;
                }
                else
                {
                    // For example, FormatString "{0:0.00} mm" shows 3.5 as "3.50 mm".
                    return string.Format(c.FormatString, (decimal)value);
                }
            }

            public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
            {
                // Strips what the format added: the text is split on spaces and the first piece
                // that parses as a decimal is returned, so "3.50 mm" yields "3.50", which the
                // binding then converts to decimal.
                string[] fields = value.ToString().Split(new char[] { ' ' });

                foreach (string field in fields)
                {
                    decimal dR;
                    if (decimal.TryParse(field, out dR))
                    {
                        return field;
                    }
                }

                // No piece parsed, so the raw text goes back and the binding's own conversion
                // decides the outcome.
                return value;
            }
        }

        #endregion

        /// <summary>
        /// The arrows are disabled only at a bound while clipping; with wrapping they always stay
        /// active.
        /// </summary>
        public bool IsUpBtnEnabled { get { return !ClipValueToMinMax || Value != Maximum; } }
        public bool IsDownBtnEnabled { get { return !ClipValueToMinMax || Value != Minimum; } }

        public System.Windows.Media.SolidColorBrush UpBtnPathFill { get { return (IsUpBtnEnabled ? Brushes.Black : Brushes.DarkGray); } }
        public System.Windows.Media.SolidColorBrush DownBtnPathFill { get { return (IsDownBtnEnabled ? Brushes.Black : Brushes.DarkGray); } }

        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();

            // The template must contain RepeatButtons named PART_UpButton and PART_DownButton and
            // a TextBox named Text_txt; a RepeatButton keeps raising Click while held, giving
            // continuous stepping.
            System.Windows.Controls.Primitives.RepeatButton BtnUp = Template.FindName("PART_UpButton", this) as System.Windows.Controls.Primitives.RepeatButton;
            System.Windows.Controls.Primitives.RepeatButton BtnDown = Template.FindName("PART_DownButton", this) as System.Windows.Controls.Primitives.RepeatButton;

            BtnUp.Click += new RoutedEventHandler(BtnUp_Click);
            BtnDown.Click += new RoutedEventHandler(BtnDown_Click);

            Text_txt = Template.FindName("Text_txt", this) as System.Windows.Controls.TextBox;

            // The binding is built in code so the converter can hold a reference to this control;
            // FindAncestor at level 1 resolves to this DecimalUpDown from inside its template.
            Text_txt.SetBinding(TextBox.TextProperty, new Binding("Value")
            {
                RelativeSource = new RelativeSource(RelativeSourceMode.FindAncestor, typeof(DecimalUpDown), 1),
                Converter = new FormatStringConverter(this)
            });

            Text_txt.PreviewMouseWheel += new MouseWheelEventHandler(Text_PreviewMouseWheel);
            Text_txt.PreviewKeyDown += new KeyEventHandler(Text_PreviewKeyDown);
        }

        /// <summary>
        /// Shows Value again through FormatString, for when the format changed but Value did not.
        /// </summary>
        public void ForceRefreshValue()
        {
            // Does nothing before the template is applied.
            Text_txt?.GetBindingExpression(TextBox.TextProperty)?.UpdateTarget();
        }

        private void BtnUp_Click(object sender, RoutedEventArgs e)
        {
            Incr();
        }

        private void BtnDown_Click(object sender, RoutedEventArgs e)
        {
            Decr();
        }

        void Text_PreviewMouseWheel(object sender, MouseWheelEventArgs e)
        {
            // Any non-positive delta, including zero, counts as a step down.
            if (e.Delta > 0)
            {
                Incr();
            }
            else
            {
                Decr();
            }
        }

        void Text_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            e.Handled = false;
            if (e.Key == Key.Up)
            {
                Incr();
                // Marking the key handled keeps the TextBox from also moving its caret.
                e.Handled = true;
            }
            else if (e.Key == Key.Down)
            {
                Decr();
                e.Handled = true;
            }
            else if (e.Key == Key.PageUp)
            {
                // Page keys take four single steps, each checked and clipped on its own, so with
                // clipping on the value stops at a bound rather than overshooting it.
                for (int i = 0; i < 4; ++i)
                {
                    Incr();
                }
                e.Handled = true;
            }
            else if (e.Key == Key.PageDown)
            {
                for (int i = 0; i < 4; ++i)
                {
                    Decr();
                }
                e.Handled = true;
            }
        }

        private void Incr()
        {
            // The check only stops stepping away from the bound itself; a step that crosses
            // Maximum lands past it and ValueChangedCallback fixes it, e.g. Maximum 10, Value 9.5,
            // Step 1 gives 10.5, then 10, or Minimum when wrapping.
            if (Value < Maximum || !ClipValueToMinMax)
            {
                Value += Step;
            }
        }

        private void Decr()
        {
            // As in Incr, a step that lands below Minimum is pulled back by ClipValue.
            if (Value > Minimum || !ClipValueToMinMax)
            {
                Value -= Step;
            }
        }
    }
}
