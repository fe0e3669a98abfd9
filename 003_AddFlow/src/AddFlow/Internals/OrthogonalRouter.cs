using System;
using System.Windows;
using System.Windows.Media;

namespace AddFlow.Internals
{
    using Norritia.WPF.Flow;

    /// <summary>
    /// Builds the points of an orthogonal link: segments that are alternately horizontal and
    /// vertical, from a side of the origin node to a side of the destination node.
    /// </summary>
    internal static class OrthogonalRouter
    {
        /// <summary>
        /// Returns the route from org to dst. Each end leaves from the middle of the node side
        /// that faces the other node, or from its pin when the pin index is valid. When the nodes
        /// are further apart horizontally than vertically the route runs horizontal, vertical,
        /// horizontal, else vertical, horizontal, vertical; the middle segment lies halfway
        /// between the facing sides, or margin beyond both nodes when the sides overlap. A link
        /// from a node to itself goes round the node's top right corner at margin distance. No
        /// coordinate is negative.
        /// </summary>
        internal static PointCollection CalculatePoints(Node org, Node dst, int pinOrg, int pinDst, double margin)
        {
            Rect ro = org.Bounds;
            Rect rd = dst.Bounds;
            Point co = GeometryPointExtractor.GetCenter(ro);
            Point cd = GeometryPointExtractor.GetCenter(rd);
            PointCollection points = new PointCollection();

            if (org == dst)
            {
                double top = ro.Top - margin >= 0 ? ro.Top - margin : ro.Bottom + margin;
                points.Add(new Point(ro.Right, co.Y));
                points.Add(new Point(ro.Right + margin, co.Y));
                points.Add(new Point(ro.Right + margin, top));
                points.Add(new Point(co.X, top));
                points.Add(new Point(co.X, top < ro.Top ? ro.Top : ro.Bottom));
            }
            else if (Math.Abs(cd.X - co.X) >= Math.Abs(cd.Y - co.Y))
            {
                bool right = cd.X >= co.X;
                double xo = right ? ro.Right : ro.Left;
                double xd = right ? rd.Left : rd.Right;
                double x;
                if (right ? xd >= xo : xd <= xo)
                    x = (xo + xd) / 2;
                else
                {
                    // The sides overlap: the route goes round beyond both nodes, both ends on
                    // the same side.
                    x = right ? Math.Max(ro.Right, rd.Right) + margin : Math.Max(0, Math.Min(ro.Left, rd.Left) - margin);
                    xd = right ? rd.Right : rd.Left;
                }
                points.Add(new Point(xo, co.Y));
                points.Add(new Point(x, co.Y));
                points.Add(new Point(x, cd.Y));
                points.Add(new Point(xd, cd.Y));
            }
            else
            {
                bool down = cd.Y >= co.Y;
                double yo = down ? ro.Bottom : ro.Top;
                double yd = down ? rd.Top : rd.Bottom;
                double y;
                if (down ? yd >= yo : yd <= yo)
                    y = (yo + yd) / 2;
                else
                {
                    y = down ? Math.Max(ro.Bottom, rd.Bottom) + margin : Math.Max(0, Math.Min(ro.Top, rd.Top) - margin);
                    yd = down ? rd.Bottom : rd.Top;
                }
                points.Add(new Point(co.X, yo));
                points.Add(new Point(co.X, y));
                points.Add(new Point(cd.X, y));
                points.Add(new Point(cd.X, yd));
            }

            // A valid pin takes the place of the end; the next point is aligned with it.
            int last = points.Count - 1;
            bool firstHorizontal = points[0].Y == points[1].Y;
            bool lastHorizontal = points[last].Y == points[last - 1].Y;
            if (org.Pins != null && pinOrg >= 0 && pinOrg < org.Pins.Count)
            {
                points[0] = AddFlow.GetPinPoint(org, pinOrg);
                points[1] = firstHorizontal ? new Point(points[1].X, points[0].Y) : new Point(points[0].X, points[1].Y);
            }
            if (dst.Pins != null && pinDst >= 0 && pinDst < dst.Pins.Count)
            {
                points[last] = AddFlow.GetPinPoint(dst, pinDst);
                points[last - 1] = lastHorizontal ? new Point(points[last - 1].X, points[last].Y) : new Point(points[last].X, points[last - 1].Y);
            }
            return points;
        }
    }
}
