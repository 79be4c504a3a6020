/*
 * Places a small rectangle inside the control's canvas by turning alignment and percentage offset
 * values into a margin. UpdateThumbPosition computes the margin once through All2Margin and then
 * binds the rectangle's Margin to a MultiBinding over the rectangle and the ancestor control's
 * AlignX, AlignY, OffsetX and OffsetY, so later changes recompute it. The converter finds the
 * owning AxisGridXY and caches it in the rectangle's Tag. It maps positions onto the canvas on a
 * 150-unit scale, clamps the result inside the canvas, and colors the rectangle dark red whenever
 * clamping occurred.
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Media;
using Shapes = System.Windows.Shapes;

namespace Utils.Controls
{
	public partial class AxisGridXY : UserControl
    {
        /// <summary>
        /// AlignX and AlignY default to Position.super, the right or bottom reference line. OffsetX
        /// and OffsetY default to zero, so an untouched control puts the rectangle's far corner on
        /// that line.
        /// </summary>
        public static readonly DependencyProperty AlignXProperty =
                             DependencyProperty.Register("AlignX", typeof(Position), typeof(AxisGridXY),
                             new UIPropertyMetadata(Position.super));
        public static readonly DependencyProperty AlignYProperty =
                             DependencyProperty.Register("AlignY", typeof(Position), typeof(AxisGridXY),
                             new UIPropertyMetadata(Position.super));
        public static readonly DependencyProperty OffsetXProperty =
                             DependencyProperty.Register("OffsetX", typeof(Decimal), typeof(AxisGridXY),
                             new UIPropertyMetadata(Decimal.Zero));
        public static readonly DependencyProperty OffsetYProperty =
                             DependencyProperty.Register("OffsetY", typeof(Decimal), typeof(AxisGridXY),
                             new UIPropertyMetadata(Decimal.Zero));

        public Position AlignX { get { return (Position)this.GetValue(AlignXProperty); } set { SetValue(AlignXProperty, value); } }
        public Position AlignY { get { return (Position)this.GetValue(AlignYProperty); } set { SetValue(AlignYProperty, value); } }
        public Decimal OffsetX { get { return (Decimal)this.GetValue(OffsetXProperty); } set { SetValue(OffsetXProperty, value); } }
        public Decimal OffsetY { get { return (Decimal)this.GetValue(OffsetYProperty); } set { SetValue(OffsetYProperty, value); } }

        public AxisGridXY()
        {
            InitializeComponent();
        }


        /// <summary>
        /// Sizes the rectangle from the control's size at load time. For example, a 700×300 control
        /// gives a 100×20 rectangle.
        /// </summary>
        void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            Watermark_rct.Width = ActualWidth / 7;
            Watermark_rct.Height = ActualHeight / 15;
        }

        public void UpdateThumbPosition()
        {
            // Drops any Margin binding left by an earlier call before the new one is built.
            BindingOperations.ClearBinding(Watermark_rct, FrameworkElement.MarginProperty);

            var all2Margin = new All2Margin();
            var parameters = new object[] { Watermark_rct, this.AlignX, this.AlignY, this.OffsetX, this.OffsetY };
            // Runs the converter by hand so the margin is applied at once. The result is
            // UnsetValue rather than a Thickness when no owning control is found, and then the
            // margin is left unchanged.
            var result = all2Margin.Convert(parameters, typeof(Thickness), null, System.Threading.Thread.CurrentThread.CurrentUICulture);
            if (result is Thickness)
            {
                var resultVal = (Thickness)result;

                Watermark_rct.Margin = resultVal;
            }
            var multiBinding = new MultiBinding { Converter = all2Margin };
            // The first source is the rectangle itself, read once. It fills values[0], which the
            // converter requires to be a Rectangle.
            multiBinding.Bindings.Add(new Binding { RelativeSource = RelativeSource.Self, Mode = BindingMode.OneTime });
            // The remaining four values come from the nearest UserControl ancestor, in the order
            // the converter reads them.
            var relativeSource = new RelativeSource(RelativeSourceMode.FindAncestor) { AncestorType = typeof(UserControl) };
            multiBinding.Bindings.Add(new Binding("AlignX") { RelativeSource = relativeSource });
            multiBinding.Bindings.Add(new Binding("AlignY") { RelativeSource = relativeSource });
            multiBinding.Bindings.Add(new Binding("OffsetX") { RelativeSource = relativeSource });
            multiBinding.Bindings.Add(new Binding("OffsetY") { RelativeSource = relativeSource });

            Watermark_rct.SetBinding(FrameworkElement.MarginProperty, multiBinding);
        }
    }

    /// <summary>
    /// Multi-value converter that expects exactly five values: the rectangle, AlignX, AlignY,
    /// OffsetX and OffsetY. Any other count, a non-rectangle first value, or a missing owner yields
    /// DependencyProperty.UnsetValue.
    /// </summary>
    public class All2Margin : System.Windows.Data.IMultiValueConverter
    {
        public object Convert(object[] values, Type targetType, object parameter, CultureInfo culture)
        {
            if (values.Length == 5)
            {
                var obj = values[0];
                var rect = obj as Shapes.Rectangle;
                if (rect != null)
                {
                    // The visual-tree search runs only while Tag is empty; after that, Tag serves
                    // as the cached owner. If Tag holds anything other than an AxisGridXY, control
                    // is null and the result is UnsetValue.
                    if (rect.Tag == null)
                    {
                        var parentControl = rect.FindVisualAncestor(x => x is AxisGridXY) as AxisGridXY;
                        if (parentControl != null)
                            rect.Tag = parentControl;
                    }
                    obj = rect.Tag;
                    var control = obj as AxisGridXY;

                    // Worked example on a 300-wide canvas with a 40-wide rectangle. Center gives
                    // PX(72.5)=145, minus 20, which is 125. Super gives PX(124)=248, minus 40,
                    // which is 208. Sub gives PX(21)=42. An OffsetX of 50 then adds
                    // PX(103)*0.5=103.
                    Thickness getMargin(Position alignX, Position alignY, decimal offsetX, decimal offsetY)
                    {
                        double leftOff = 0, topOff = 0;
                        switch (alignX)
                        {
                            case Position.sub: leftOff = PX(030d - 9d); break;
                            case Position.center: leftOff = PX(145d / 2d) - rect.Width / 2d; break;
                            case Position.super: leftOff = PX(115d + 9.0d) - rect.Width; break;
                        }
                        switch (alignY)
                        {
                            case Position.sub: topOff = PY(030d - 9d); break;
                            case Position.center: topOff = PY(145d / 2d) - rect.Height / 2d; break;
                            case Position.super: topOff = PY(115d + 9.0d) - rect.Height; break;
                        }

                        // Becomes true when either axis had to be pulled back inside the canvas.
                        // It decides the fill color below.
                        var resetColor = false;

                        leftOff += OffX((double)offsetX);
                        // When the right edge passes the canvas, the rectangle is moved back flush
                        // with it. A negative left position is raised to zero instead.
                        if (leftOff + rect.Width > control.Canvas_img.ActualWidth)
                        {
                            leftOff = control.Canvas_img.ActualWidth - rect.Width;
                            resetColor = true;
                        }
                        else if (leftOff < 0)
                        {
                            leftOff = 0;
                            resetColor = true;
                        }
                        topOff += OffY((double)offsetY);
                        if (topOff + rect.Height > control.Canvas_img.ActualHeight)
                        {
                            topOff = control.Canvas_img.ActualHeight - rect.Height;
                            resetColor = true;
                        }
                        else if (topOff < 0)
                        {
                            topOff = 0;
                            resetColor = true;
                        }

                        // Dark red signals that the requested position was clamped. Otherwise the
                        // brush is built from the fixed packed color value.
                        rect.Fill = resetColor ? Brushes.DarkRed : 0xFF78AB45U.ToSolidColorBrush();

                        // Only left and top are computed; the rectangle's existing right and
                        // bottom margins are kept.
                        return new Thickness(leftOff, topOff, rect.Margin.Right, rect.Margin.Bottom);
                    }

                    // PX and PY scale a 0–150 unit coordinate to the canvas's actual size. OffX
                    // and OffY treat the offset as a percentage of the 103-unit span between the
                    // sub line (21) and the super line (124).
                    double PX(double v) => v * control.Canvas_img.ActualWidth / 150d;
                    double PY(double v) => v * control.Canvas_img.ActualHeight / 150d;
                    double OffX(double v) => PX(124d - 21d) * v / 100;
                    double OffY(double v) => PY(124d - 21d) * v / 100;

                    // The local functions above read control without a null check, so getMargin is
                    // called only inside this guard.
                    if (control != null)
                    {
                        return getMargin((Position)values[1], (Position)values[2], (decimal)values[3], (decimal)values[4]);
                    }
                }
            }

            return DependencyProperty.UnsetValue;
        }

        /// <summary>
        /// Returns the incoming value as the only element of the array.
        /// </summary>
        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, CultureInfo culture)
        {
            return new object[] { value };
        }
    }
}
