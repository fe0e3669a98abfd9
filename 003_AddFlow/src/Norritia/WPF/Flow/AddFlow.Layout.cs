using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Media;

namespace Norritia.WPF.Flow
{
    /// <summary>
    /// The elements placed in Children (NodeItem, LineNode, NodeLabel or any other) and the
    /// frame of the control. With LayoutMode Horizontal they are laid out in one row, inside the
    /// border and the padding, each centred vertically: a strip of steps. The diagram items
    /// (Items) are measured and drawn only outside the row layout.
    /// </summary>
    public partial class AddFlow
    {
        public static readonly DependencyProperty LayoutModeProperty = DependencyProperty.Register("LayoutMode", typeof(LayoutMode), typeof(AddFlow),
            new FrameworkPropertyMetadata(Norritia.WPF.Flow.LayoutMode.None, FrameworkPropertyMetadataOptions.AffectsMeasure | FrameworkPropertyMetadataOptions.AffectsArrange));
        public static readonly DependencyProperty LineColorProperty = DependencyProperty.Register("LineColor", typeof(Color), typeof(AddFlow),
            new FrameworkPropertyMetadata(Colors.Gray, new PropertyChangedCallback(LineColorPropertyChanged)));
        public static readonly DependencyProperty BorderBrushProperty = Border.BorderBrushProperty.AddOwner(typeof(AddFlow),
            new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.AffectsRender));
        public static readonly DependencyProperty BorderThicknessProperty = Border.BorderThicknessProperty.AddOwner(typeof(AddFlow),
            new FrameworkPropertyMetadata(new Thickness(), FrameworkPropertyMetadataOptions.AffectsMeasure | FrameworkPropertyMetadataOptions.AffectsRender));
        public static readonly DependencyProperty PaddingProperty = Border.PaddingProperty.AddOwner(typeof(AddFlow),
            new FrameworkPropertyMetadata(new Thickness(), FrameworkPropertyMetadataOptions.AffectsMeasure));
        public static readonly DependencyProperty ForegroundProperty = TextElement.ForegroundProperty.AddOwner(typeof(AddFlow),
            new FrameworkPropertyMetadata(SystemColors.ControlTextBrush, FrameworkPropertyMetadataOptions.Inherits));

        /// <summary>
        /// How the elements of Children are placed
        /// </summary>
        public LayoutMode LayoutMode
        {
            get { return (LayoutMode)GetValue(LayoutModeProperty); }
            set { SetValue(LayoutModeProperty, value); }
        }

        /// <summary>
        /// Colour of the LineNode elements that have no Fill of their own
        /// </summary>
        public Color LineColor
        {
            get { return (Color)GetValue(LineColorProperty); }
            set { SetValue(LineColorProperty, value); }
        }

        public Brush BorderBrush
        {
            get { return (Brush)GetValue(BorderBrushProperty); }
            set { SetValue(BorderBrushProperty, value); }
        }

        public Thickness BorderThickness
        {
            get { return (Thickness)GetValue(BorderThicknessProperty); }
            set { SetValue(BorderThicknessProperty, value); }
        }

        /// <summary>
        /// Space between the border and the row of elements
        /// </summary>
        public Thickness Padding
        {
            get { return (Thickness)GetValue(PaddingProperty); }
            set { SetValue(PaddingProperty, value); }
        }

        /// <summary>
        /// Text brush, inherited by the elements of Children
        /// </summary>
        public Brush Foreground
        {
            get { return (Brush)GetValue(ForegroundProperty); }
            set { SetValue(ForegroundProperty, value); }
        }

        private static void LineColorPropertyChanged(DependencyObject obj, DependencyPropertyChangedEventArgs args)
        {
            AddFlow addFlow = obj as AddFlow;
            if (addFlow != null)
            {
                foreach (UIElement child in addFlow.InternalChildren)
                {
                    if (child is LineNode)
                        child.InvalidateVisual();
                }
            }
        }

        /// <summary>
        /// Size of the row: the elements side by side, plus the border and the padding
        /// </summary>
        private Size MeasureRow()
        {
            Size infinite = new Size(double.PositiveInfinity, double.PositiveInfinity);
            double width = 0;
            double height = 0;
            foreach (UIElement child in InternalChildren)
            {
                child.Measure(infinite);
                width += child.DesiredSize.Width;
                height = Math.Max(height, child.DesiredSize.Height);
            }
            Thickness b = BorderThickness;
            Thickness p = Padding;
            return new Size(width + b.Left + b.Right + p.Left + p.Right, height + b.Top + b.Bottom + p.Top + p.Bottom);
        }

        protected override Size ArrangeOverride(Size arrangeSize)
        {
            if (LayoutMode != LayoutMode.Horizontal)
            {
                return base.ArrangeOverride(arrangeSize);
            }
            Thickness b = BorderThickness;
            Thickness p = Padding;
            double x = b.Left + p.Left;
            double top = b.Top + p.Top;
            double height = Math.Max(0, arrangeSize.Height - top - b.Bottom - p.Bottom);
            foreach (UIElement child in InternalChildren)
            {
                Size size = child.DesiredSize;
                child.Arrange(new Rect(x, top + (height - size.Height) / 2, size.Width, size.Height));
                x += size.Width;
            }
            return arrangeSize;
        }

        /// <summary>
        /// Draws the border, each side as thick as BorderThickness gives it
        /// </summary>
        private void DrawBorder(DrawingContext dc, Rect rect)
        {
            Brush brush = BorderBrush;
            Thickness b = BorderThickness;
            if (brush == null || (b.Left == 0 && b.Top == 0 && b.Right == 0 && b.Bottom == 0))
            {
                return;
            }
            dc.DrawRectangle(brush, null, new Rect(rect.Left, rect.Top, rect.Width, Math.Min(b.Top, rect.Height)));
            dc.DrawRectangle(brush, null, new Rect(rect.Left, Math.Max(rect.Top, rect.Bottom - b.Bottom), rect.Width, Math.Min(b.Bottom, rect.Height)));
            dc.DrawRectangle(brush, null, new Rect(rect.Left, rect.Top, Math.Min(b.Left, rect.Width), rect.Height));
            dc.DrawRectangle(brush, null, new Rect(Math.Max(rect.Left, rect.Right - b.Right), rect.Top, Math.Min(b.Right, rect.Width), rect.Height));
        }
    }
}
