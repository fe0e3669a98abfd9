using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace Norritia.WPF.Flow
{
    /// <summary>
    /// A step shown in the control's Children: its content, centred inside the padding, on a box
    /// with rounded ends filled with Fill, over the Background.
    /// </summary>
    public class NodeItem : ContentControl
    {
        public static readonly DependencyProperty FillProperty = DependencyProperty.Register("Fill", typeof(Brush), typeof(NodeItem),
            new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.AffectsRender));

        /// <summary>
        /// Brush of the box of the step
        /// </summary>
        public Brush Fill
        {
            get { return (Brush)GetValue(FillProperty); }
            set { SetValue(FillProperty, value); }
        }

        protected override Size MeasureOverride(Size constraint)
        {
            Thickness p = Padding;
            double h = p.Left + p.Right;
            double v = p.Top + p.Bottom;
            Size content = base.MeasureOverride(new Size(Math.Max(0, constraint.Width - h), Math.Max(0, constraint.Height - v)));
            return new Size(content.Width + h, content.Height + v);
        }

        protected override Size ArrangeOverride(Size arrangeBounds)
        {
            UIElement content = VisualChildrenCount > 0 ? GetVisualChild(0) as UIElement : null;
            if (content != null)
            {
                Thickness p = Padding;
                double width = Math.Max(0, arrangeBounds.Width - p.Left - p.Right);
                double height = Math.Max(0, arrangeBounds.Height - p.Top - p.Bottom);
                Size size = content.DesiredSize;
                content.Arrange(new Rect(p.Left + Math.Max(0, (width - size.Width) / 2), p.Top + Math.Max(0, (height - size.Height) / 2),
                    Math.Min(size.Width, width), Math.Min(size.Height, height)));
            }
            return arrangeBounds;
        }

        protected override void OnRender(DrawingContext dc)
        {
            Rect rect = new Rect(RenderSize);
            dc.DrawRectangle(Background, null, rect);
            double radius = Math.Min(rect.Height, rect.Width) / 4;
            dc.DrawRoundedRectangle(Fill, null, rect, radius, radius);
        }
    }

    /// <summary>
    /// A stretch of line between steps, drawn across its middle, inside the padding, in Fill or,
    /// when Fill is null, in the LineColor of the control.
    /// </summary>
    public class LineNode : Control
    {
        /// <summary>
        /// Length of the line when no Width is given, and its thickness
        /// </summary>
        private const double DefaultLength = 20;
        private const double LineThickness = 2;

        public static readonly DependencyProperty FillProperty = DependencyProperty.Register("Fill", typeof(Brush), typeof(LineNode),
            new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.AffectsRender));

        public Brush Fill
        {
            get { return (Brush)GetValue(FillProperty); }
            set { SetValue(FillProperty, value); }
        }

        protected override Size MeasureOverride(Size constraint)
        {
            Thickness p = Padding;
            return new Size(DefaultLength + p.Left + p.Right, LineThickness + p.Top + p.Bottom);
        }

        protected override void OnRender(DrawingContext dc)
        {
            Brush brush = Fill;
            AddFlow addFlow = Parent as AddFlow;
            if (brush == null && addFlow != null)
                brush = new SolidColorBrush(addFlow.LineColor);
            Thickness p = Padding;
            double width = Math.Max(0, RenderSize.Width - p.Left - p.Right);
            double height = Math.Max(0, RenderSize.Height - p.Top - p.Bottom);
            dc.DrawRectangle(brush, null, new Rect(p.Left, p.Top + Math.Max(0, (height - LineThickness) / 2), width, Math.Min(LineThickness, height)));
        }
    }

    /// <summary>
    /// A text shown in the control's Children, such as the state at the end of the steps
    /// </summary>
    public class NodeLabel : Label
    {
    }
}
