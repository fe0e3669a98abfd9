using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Shapes;

namespace AddFlow.Internals
{
    using Norritia.WPF.Flow;

    /// <summary>
    /// A box the user draws with the mouse from the press point, as the selection box does. When
    /// the button is released the box is handed to Complete and the adorner goes away.
    /// </summary>
    internal abstract class DrawBoxAdorner : Adorner
    {
        protected AddFlow addFlow;
        private Point startPoint;
        private Point endPoint;
        private Rectangle rectangle;
        private Canvas canvas;
        private VisualCollection visuals;
        private bool isDone;

        protected DrawBoxAdorner(AddFlow addFlow, Point point, Style boxStyle)
            : base(addFlow)
        {
            this.addFlow = addFlow;
            startPoint = point;
            endPoint = point;
            canvas = new Canvas();
            // Only to intercept mouse events
            canvas.Background = Brushes.Transparent;
            visuals = new VisualCollection(this);
            visuals.Add(canvas);
            rectangle = new Rectangle();
            if (boxStyle != null)
            {
                rectangle.Style = boxStyle;
            }
            else
            {
                // Without a style, a dashed outline one pixel wide at any zoom
                rectangle.Stroke = Brushes.Gray;
                rectangle.StrokeThickness = 1 / addFlow.Zoom;
                rectangle.StrokeDashArray = new DoubleCollection(new double[] { 4, 4 });
            }
            canvas.Children.Add(rectangle);
        }

        /// <summary>
        /// Does the work of the box; r is in diagram coordinates, cut to the positive area.
        /// </summary>
        protected abstract void Complete(Rect r);

        /// <summary>
        /// Called once the adorner is gone, whether the box was completed or not
        /// </summary>
        protected abstract void Finish();

        protected override int VisualChildrenCount
        {
            get { return visuals.Count; }
        }

        protected override Visual GetVisualChild(int index)
        {
            return visuals[index];
        }

        protected override Size ArrangeOverride(Size finalSize)
        {
            canvas.Arrange(new Rect(finalSize));
            return finalSize;
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            if (e.LeftButton == MouseButtonState.Pressed)
            {
                if (!this.IsMouseCaptured)
                    this.CaptureMouse();
                endPoint = e.GetPosition(this);
                if (!addFlow.AutoScrollManager.TryAutoScroll(addFlow, new EventHandler(TimerScrollOnTick)))
                    AdjustRectangle();
                e.Handled = true;
            }
        }

        protected override void OnMouseUp(MouseButtonEventArgs e)
        {
            endPoint = e.GetPosition(this);
            Rect r = Rect.Intersect(new Rect(startPoint, endPoint), new Rect(0, 0, double.PositiveInfinity, double.PositiveInfinity));
            Close();
            // A click without a drag draws nothing.
            if (!r.IsEmpty && r.Width > 0 && r.Height > 0)
                Complete(r);
            e.Handled = true;
        }

        protected override void OnLostMouseCapture(MouseEventArgs e)
        {
            base.OnLostMouseCapture(e);
            Close();
        }

        private void TimerScrollOnTick(object sender, EventArgs args)
        {
            // The view moved under the mouse, so the box end is read again.
            addFlow.AutoScrollManager.GetScrollDelta(addFlow, true);
            endPoint = Mouse.GetPosition(this);
            AdjustRectangle();
        }

        private void AdjustRectangle()
        {
            Rect r = new Rect(startPoint, endPoint);
            Canvas.SetLeft(rectangle, r.Left);
            Canvas.SetTop(rectangle, r.Top);
            rectangle.Width = r.Width;
            rectangle.Height = r.Height;
        }

        private void Close()
        {
            if (isDone)
                return;
            isDone = true;
            addFlow.AutoScrollManager.Stop();
            if (this.IsMouseCaptured)
                this.ReleaseMouseCapture();
            AdornerLayer al = AdornerLayer.GetAdornerLayer(addFlow);
            if (al != null)
                al.Remove(this);
            Finish();
        }
    }

    /// <summary>
    /// Zoom box: the view is zoomed onto the box drawn
    /// </summary>
    internal class ZoomAdorner : DrawBoxAdorner
    {
        internal ZoomAdorner(AddFlow addFlow, Point point)
            : base(addFlow, point, addFlow.ZoomingBoxStyle)
        {
            addFlow.IsZooming = true;
        }

        protected override void Complete(Rect r)
        {
            addFlow.ZoomRectangle(r);
        }

        protected override void Finish()
        {
            addFlow.IsZooming = false;
        }
    }

    /// <summary>
    /// Node creation box: a node of the control's node model is added in the box drawn
    /// </summary>
    internal class NodeDrawAdorner : DrawBoxAdorner
    {
        internal NodeDrawAdorner(AddFlow addFlow, Point point)
            : base(addFlow, point, addFlow.SelectionBoxStyle)
        {
            addFlow.IsCreatingNode = true;
        }

        protected override void Complete(Rect r)
        {
            Node node = new Node(r.Left, r.Top, r.Width, r.Height, addFlow.NodeModel.Text, addFlow);
            addFlow.AddDrawnItem(() => addFlow.AddNode(node));
        }

        protected override void Finish()
        {
            addFlow.IsCreatingNode = false;
        }
    }

    /// <summary>
    /// Caption creation box: a caption of the control's caption model is added in the box drawn
    /// </summary>
    internal class CaptionDrawAdorner : DrawBoxAdorner
    {
        internal CaptionDrawAdorner(AddFlow addFlow, Point point)
            : base(addFlow, point, addFlow.SelectionBoxStyle)
        {
            addFlow.IsCreatingCaption = true;
        }

        protected override void Complete(Rect r)
        {
            Caption caption = new Caption(r.Left, r.Top, r.Width, r.Height, addFlow.CaptionModel.Text, null, addFlow);
            addFlow.AddDrawnItem(() => addFlow.AddCaption(caption));
        }

        protected override void Finish()
        {
            addFlow.IsCreatingCaption = false;
        }
    }
}
