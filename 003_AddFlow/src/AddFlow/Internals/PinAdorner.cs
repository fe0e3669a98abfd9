/*
 * Shows the connection pins of one node on a canvas over the AddFlow control and moves link ends
 * onto them. When the node has a PinsLayout, the constructor rebuilds node.Pins with one new Pin
 * per layout entry. Otherwise it adds one default pin at the node centre, unless a link is being
 * created. Each pin is then centred on its point from GetPinPosition. Every link of the node whose
 * origin or destination pin is that pin object gets its first or last point moved there.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Media;

namespace AddFlow.Internals
{
    using Norritia.WPF.Flow;

    internal class PinAdorner : Adorner
    {
        #region Fields

        private Canvas canvas;
        private VisualCollection visuals;
        private Pin defaultPin;
        private Node node;

        #endregion

        #region Constructors

        internal PinAdorner(AddFlow parent, Node node)
            : base(parent)
        {
            Node = node;

            canvas = new Canvas();
            visuals = new VisualCollection(this);

            int val = visuals.Add(canvas);

            int i;
            Pin pin;

            if (node.PinsLayout != null)
            {
                // Replaces the node's pin list each time an adorner is built, so node.Pins always
                // holds fresh Pin objects, indexed in layout order.
                node.Pins = new List<Pin>();

                for (i = 0; i < node.PinsLayout.Count; i++)
                {

                    pin = new Pin(node);
                    pin.Position = node.PinsLayout[i];
                    pin.Index = i;
                    node.Pins.Add(pin);

                    canvas.Children.Add(pin);
                }
            }
            else
            {
                // While a link is being drawn, a node without PinsLayout gets no default pin, and
                // the canvas stays empty.
                if (!parent.IsCreatingLink)
                {
                    defaultPin = new Pin(node);
                    // Position is in percent of the node bounds, so (50, 50) is the node centre.
                    defaultPin.Position = new Point(50, 50);
                    defaultPin.Index = 0;

                    var childIndex = canvas.Children.Add(defaultPin);
                }
            }

            // Add Position to PinsLayout of all the already defined links.
            if (Node.Pins != null)
            {
                foreach (Pin pin2 in Node.Pins)
                {
                    var location = pin2.GetPinPosition();
                    // Offsets by half the pin size so the pin is centred on its point; for
                    // example, a point of (120, 80) with an 8 by 8 pin gives a left of 116 and a
                    // top of 76.
                    Canvas.SetLeft(pin2, location.X - pin2.Width / 2.0);
                    Canvas.SetTop(pin2, location.Y - pin2.Height / 2.0);

                    foreach (Link link in Node.Links)
                    {
                        Pin orgPin = link.GetOrgPin();
                        if (orgPin != null)
                        {
                            // == on Pin compares references here, so only links whose GetOrgPin
                            // returns one of these new Pin objects are moved.
                            if (orgPin == pin2)
                            {
                                // The origin pin sets point 0 of the link.
                                link.SetPointAt(0, location);
                            }
                        }

                        Pin dstPin = link.GetDstPin();
                        if (dstPin != null)
                        {
                            if (dstPin == pin2)
                            {
                                // The destination pin sets the last point, at index CountPoints()
                                // - 1.
                                link.SetPointAt(link.CountPoints() - 1, location);
                            }
                        }
                    }
                }
            }
            else
            {
                // The default pin is not in Node.Pins, so it is placed here and no link end is
                // moved onto it.
                if (defaultPin != null)
                {
                    var location = defaultPin.GetPinPosition();
                    Canvas.SetLeft(defaultPin, location.X - defaultPin.Width / 2.0);
                    Canvas.SetTop(defaultPin, location.Y - defaultPin.Height / 2.0);
                }
            }
        }

        #endregion

        #region Children related

        protected override int VisualChildrenCount
        {
            get { return visuals.Count; }
        }

        protected override Visual GetVisualChild(int index)
        {
            return visuals[index];
        }

        #endregion Children related

        #region Arrange

        protected override Size ArrangeOverride(Size finalSize)
        {
            canvas.Arrange(new Rect(finalSize));
            return finalSize;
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

        #endregion
    }
}
