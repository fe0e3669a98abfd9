/*
 * Draws one connection point of a node as a small shape and starts new links from it. The
 * constructor takes the size, brushes and shape from the node's AddFlow control, and
 * Pin_SizeChanged copies the size and brushes onto that shape. Entering or leaving the pin marks
 * it as the control's hit pin and grows or shrinks it by one unit on each side. A left-button drag
 * from an Out pin adds a LinkDrawAdorner and sets IsCreatingLink. Position is a percentage of the
 * node bounds, and GetPinPosition turns it into a rotated point on the control.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Shapes;
using Norritia.WPF.Flow;

namespace Norritia.WPF.Flow
{
    public class Pin : ContentControl
    {
        #region Fields

        private Node node;
        private int index;

        /// <summary>
        /// Position within the node in %.
        /// </summary>
        private Point position;
        private bool isIn;
        private bool isOut;

        #endregion

        #region Constructors

        public Pin(Node node)
        {
            // Both directions are on by default, so a new pin accepts and starts links.
            In = true;
            Out = true;
            this.Node = node;
            if (this.Node != null)
            {
                // Without a node or a control, the pin keeps its default size and content.
                AddFlow graph = this.Node.AddFlow;
                if (graph != null)
                {
                    Width = graph.PinSize;
                    Height = graph.PinSize;
                    BorderBrush = graph.PinStroke;
                    Background = graph.PinFill;

                    // Every shape sets Content, which Pin_SizeChanged sizes and paints.
                    switch (graph.PinShape)
                    {
                        case PinShape.Circle:
                            {
                                Content = new Ellipse();
                                break;
                            }
                        case PinShape.Square:
                        case PinShape.Rectangle:
                            {
                                Content = new Rectangle();
                                break;
                            }
                        case PinShape.Triangle:
                            {
                                // A unit triangle, pointing up, stretched over the pin.
                                Polygon triangle = new Polygon();
                                triangle.Points = new PointCollection(new Point[] { new Point(0, 1), new Point(0.5, 0), new Point(1, 1) });
                                triangle.Stretch = Stretch.Fill;
                                Content = triangle;
                                break;
                            }
                        default:
                            break;
                    }
                }
            }

            this.SizeChanged += Pin_SizeChanged;
        }

        private void Pin_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            if (this.Node != null)
            {
                AddFlow graph = this.Node.AddFlow;
                if (graph != null)
                {
                    // The shape gets the pin's current size and brushes on every size change,
                    // including the changes from Grow.
                    Shape shape = Content as Shape;
                    shape.Width = Width;
                    shape.Height = Height;
                    shape.Stroke = BorderBrush;
                    shape.Fill = Background;
                }
            }
        }

        #endregion

        #region Mouse overrides

        protected override void OnMouseEnter(MouseEventArgs e)
        {
            base.OnMouseEnter(e);

            if (this.Node != null)
            {
                AddFlow graph = this.Node.AddFlow;
                if (graph != null)
                {
                    // HitPin points at this pin only while the mouse is over it; OnMouseLeave
                    // clears it.
                    graph.HitPin = this;
                    graph.IsMouseOverPin = true;
                    // Adds 2 to the width and height and moves the pin up and left by 1, so it
                    // grows around its centre; for example, a size of 8 at left 116 becomes 10 at
                    // left 115.
                    Grow(1.0);
                }
            }
        }

        protected override void OnMouseLeave(MouseEventArgs e)
        {
            base.OnMouseLeave(e);

            if (this.Node != null)
            {
                AddFlow graph = this.Node.AddFlow;
                if (graph != null)
                {
                    graph.HitPin = null;
                    graph.IsMouseOverPin = false;
                    Grow(-1.0);
                }
            }
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);

            if (this.Node == null || this.Node.AddFlow == null)
            {
                return;
            }

            // Dragging with the left button from an Out pin starts a new link through a
            // LinkDrawAdorner on the control's adorner layer.
            if (e.LeftButton == MouseButtonState.Pressed)
            {
                AddFlow graph = this.Node.AddFlow;
                // A pin with Out set to false never starts a link.
                if (Out)
                {
                    // start creating a new link
                    AdornerLayer adornerLayer = AdornerLayer.GetAdornerLayer(graph);
                    if (adornerLayer != null)
                    {
                        global::AddFlow.Internals.LinkDrawAdorner creatingLinkAdorner = new global::AddFlow.Internals.LinkDrawAdorner(graph, this.Node, this);
                        if (creatingLinkAdorner != null)
                        {
                            adornerLayer.Add(creatingLinkAdorner);
                            // IsCreatingLink is set only after the adorner is on the layer;
                            // PinAdorner reads it to skip the default pin.
                            graph.IsCreatingLink = true;
                            e.Handled = true;
                        }
                    }
                }
            }
        }

        #endregion

        #region Public Properties

        public Node Node
        {
            get
            {
                return node;
            }
            internal set
            {
                node = value;
            }
        }

        public int Index
        {
            get
            {
                return index;
            }
            internal set
            {
                index = value;
            }
        }

        public Point Position
        {
            get
            {
                return position;
            }
            internal set
            {
                position = value;
            }
        }

        public bool In
        {
            get
            {
                return isIn;
            }
            set
            {
                isIn = value;
            }
        }

        public bool Out
        {
            get
            {
                return isOut;
            }
            set
            {
                isOut = value;
            }
        }

        #endregion

        #region Internals

        /// <summary>
        /// Returns the position on the node.
        /// </summary>
        /// <returns></returns>
        internal Point GetPinPosition()
        {
            // Maps the percentage position into the node bounds, then rotates the point about the
            // bounds centre by RotationAngle. For example, bounds at (100, 50) of size 200 by 80
            // with a Position of (25, 50) give x = 100 + 2 × 25 = 150 and y = 50 + 0.8 × 50 = 90,
            // before the rotation about (200, 90).
            var R = Node.Bounds;

            var R2 = global::AddFlow.Internals.GeometryPointExtractor.GetCenter(R);
            var rotAngle = Node.RotationAngle;
            var x = R.Left + R.Width / 100.0 * Position.X;
            var y = R.Top + R.Height / 100.0 * Position.Y;
            var location = new Point(x, y);
            location = global::AddFlow.Internals.GeometryPointExtractor.RotatePoint(location, R2, rotAngle);
            return location;
        }

        /// <summary>
        /// A positive howMuch grows the pin and a negative one shrinks it, by howMuch on each side.
        /// It needs Canvas.Left and Canvas.Top to be set already, as PinAdorner does; an unset
        /// value is NaN and stays NaN.
        /// </summary>
        private void Grow(double howMuch)
        {
            Width = Width + 2 * howMuch;
            Height = Height + 2 * howMuch;

            Canvas.SetLeft(this, Canvas.GetLeft(this) - howMuch);
            Canvas.SetTop(this, Canvas.GetTop(this) - howMuch);

        }

        #endregion
    }
}
