/*
 * Draws a brush-filled rectangle over the adorned element and shifts it by two offsets; setting
 * either offset asks the adorner layer to update, which re-reads GetDesiredTransform and applies
 * the offsets.
 */
using System.Windows;
using System.Windows.Documents;
using System.Windows.Media;
using System.Windows.Shapes;

namespace Utils
{
	/// <summary>
	/// A picture of a dragged element (brush, usually a VisualBrush of it) drawn over it in its
	/// adorner layer and moved by OffsetLeft/OffsetTop as the pointer moves.
	/// </summary>
	public class DragAdorner : Adorner
	{
		readonly Rectangle picture;
		double offsetLeft, offsetTop;

		public DragAdorner(UIElement adornedElement, Size size, Brush brush) : base(adornedElement)
		{
			picture = new Rectangle { Width = size.Width, Height = size.Height, Fill = brush, IsHitTestVisible = false };
			// Both the adorner and its rectangle ignore hit tests, so pointer input reaches the
			// elements underneath.
			IsHitTestVisible = false;
			AddVisualChild(picture);
		}

		public double OffsetLeft
		{
			get { return offsetLeft; }
			set { offsetLeft = value; UpdatePosition(); }
		}

		public double OffsetTop
		{
			get { return offsetTop; }
			set { offsetTop = value; UpdatePosition(); }
		}

		/// <summary>
		/// The Parent check is a no-op until the adorner is added to a layer.
		/// </summary>
		void UpdatePosition()
		{
			(Parent as AdornerLayer)?.Update(AdornedElement);
		}

		protected override Size MeasureOverride(Size constraint)
		{
			picture.Measure(constraint);
			return picture.DesiredSize;
		}

		protected override Size ArrangeOverride(Size finalSize)
		{
			picture.Arrange(new Rect(finalSize));
			return finalSize;
		}

		protected override int VisualChildrenCount => 1;

		/// <summary>
		/// The index is ignored, since the rectangle is the only child.
		/// </summary>
		protected override Visual GetVisualChild(int index) { return picture; }

		public override GeneralTransform GetDesiredTransform(GeneralTransform transform)
		{
			var result = new GeneralTransformGroup();
			result.Children.Add(base.GetDesiredTransform(transform));
			// The translation comes after the layer's own transform, so offsets (10, 20) move the
			// picture 10 right and 20 down.
			result.Children.Add(new TranslateTransform(offsetLeft, offsetTop));
			return result;
		}
	}
}
