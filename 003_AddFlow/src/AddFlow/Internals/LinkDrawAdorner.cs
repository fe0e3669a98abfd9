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
    /// Draws a new link from a pin of a node: a line follows the mouse, and when the button is
    /// released over another node (on one of its In pins, or anywhere on it) the link is created
    /// between the two nodes if the control allows it.
    /// </summary>
    internal class LinkDrawAdorner : Adorner
    {
        private AddFlow addFlow;
        private Node org;
        private Pin pin;
        private Node overNode;
        private Line line;
        private Canvas canvas;
        private VisualCollection visuals;
        private bool isDone;

        internal LinkDrawAdorner(AddFlow addFlow, Node org, Pin pin)
            : base(addFlow)
        {
            this.addFlow = addFlow;
            this.org = org;
            this.pin = pin;

            canvas = new Canvas();
            // Only to intercept mouse events
            canvas.Background = Brushes.Transparent;
            visuals = new VisualCollection(this);
            visuals.Add(canvas);

            Point start = pin.GetPinPosition();
            line = new Line();
            line.X1 = line.X2 = start.X;
            line.Y1 = line.Y2 = start.Y;
            line.Stroke = addFlow.LinkModel.Stroke ?? Brushes.Black;
            line.StrokeThickness = 1 / addFlow.Zoom;
            line.StrokeDashArray = new DoubleCollection(new double[] { 4, 4 });
            canvas.Children.Add(line);
        }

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
            if (e.LeftButton != MouseButtonState.Pressed)
            {
                Close();
                return;
            }
            if (!this.IsMouseCaptured)
                this.CaptureMouse();
            Point p = e.GetPosition(this);
            line.X2 = p.X;
            line.Y2 = p.Y;

            // The node under the mouse shows it is a possible destination through IsLinkingOver.
            Node node = addFlow.GetItemAt(p, ItemSet.Items) as Node;
            if (node != overNode)
            {
                if (overNode != null)
                    overNode.IsLinkingOver = false;
                overNode = node;
                if (overNode != null)
                    overNode.IsLinkingOver = true;
            }
            e.Handled = true;
        }

        protected override void OnMouseUp(MouseButtonEventArgs e)
        {
            Point p = e.GetPosition(this);
            Close();
            Node dst = addFlow.GetItemAt(p, ItemSet.Items) as Node;
            if (dst != null && addFlow.CanDrawLink)
                CreateLink(dst, p);
            e.Handled = true;
        }

        protected override void OnLostMouseCapture(MouseEventArgs e)
        {
            base.OnLostMouseCapture(e);
            Close();
        }

        private void CreateLink(Node dst, Point p)
        {
            // Pin indexes count only on nodes that have pins; the default pin of a node without
            // PinsLayout is not one of them.
            int pinOrgIndex = org.Pins != null ? pin.Index : -1;
            Pin dstPin = dst.HitTestInPin(p);
            int pinDstIndex = dstPin != null ? dstPin.Index : -1;

            Link link = new Link(org, dst, pinOrgIndex, pinDstIndex, addFlow.LinkModel.Text, addFlow);
            if (!addFlow.ValidateOutgoingLink(link, org) || !addFlow.ValidateIncomingLink(link, dst))
                return;

            addFlow.AddDrawnItem(() => addFlow.AddLink(link));
        }

        private void Close()
        {
            if (isDone)
                return;
            isDone = true;
            if (overNode != null)
            {
                overNode.IsLinkingOver = false;
                overNode = null;
            }
            addFlow.IsCreatingLink = false;
            if (this.IsMouseCaptured)
                this.ReleaseMouseCapture();
            AdornerLayer al = AdornerLayer.GetAdornerLayer(addFlow);
            if (al != null)
                al.Remove(this);
        }
    }
}
