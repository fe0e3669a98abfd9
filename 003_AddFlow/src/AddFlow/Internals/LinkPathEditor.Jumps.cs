using System;
using System.Collections.Generic;
using System.Windows;

namespace AddFlow.Internals
{
    using Norritia.WPF.Flow;

    internal partial class LinkPathEditor
    {
        /// <summary>
        /// Works out where the links cross, for the jumps: fills each link's SegmentCrossings, one
        /// list per segment of its collapsed points (Link.CollapseDuplicatePoints), with the
        /// crossing points and the link and segment crossed. The segments are swept from left to
        /// right, each one being tested against the segments it overlaps along X. Only crossings
        /// inside both segments count; Bézier and spline links take no part. A link whose jumps
        /// may have changed is marked to be drawn again.
        /// </summary>
        internal void UpdateJumps(IEnumerable<Link> links)
        {
            PointOrderComparer comparer = new PointOrderComparer();
            this.pointList = new ComparableList(comparer);

            foreach (Link link in links)
            {
                bool hadCrossings = link.SegmentCrossings != null;
                link.SegmentCrossings = null;
                if (!link.IsBezierOrSpline && link.Points != null && link.Points.Count >= 2)
                {
                    Point[] pts = new Point[link.Points.Count];
                    int n = link.CollapseDuplicatePoints(pts);
                    if (n >= 2)
                    {
                        link.SegmentCrossings = new List<LinkSegmentPoint>[n - 1];
                        for (int i = 0; i < n - 1; i++)
                        {
                            LinkSegment segment = new LinkSegment(link, i, pts[i], pts[i + 1]);
                            JoinPoint a = new JoinPoint(segment, pts[i], true);
                            JoinPoint b = new JoinPoint(segment, pts[i + 1], false);
                            // The point met first by the sweep starts the segment.
                            if (comparer.Compare(a, b) > 0)
                            {
                                a = new JoinPoint(segment, pts[i + 1], true);
                                b = new JoinPoint(segment, pts[i], false);
                            }
                            this.pointList.Add(a);
                            this.pointList.Add(b);
                        }
                    }
                }
                if (hadCrossings)
                    link.NeedsRender = true;
            }

            this.pointList.Sort(comparer);
            List<LinkSegment> active = new List<LinkSegment>();
            foreach (object o in this.pointList)
            {
                JoinPoint joinPoint = (JoinPoint)o;
                if (joinPoint.IsEnd())
                {
                    active.Remove(joinPoint.Segment);
                    continue;
                }
                LinkSegment segment = joinPoint.Segment;
                foreach (LinkSegment other in active)
                {
                    Point crossing;
                    if (Crosses(segment, other, out crossing))
                    {
                        AddCrossing(segment, other, crossing);
                        AddCrossing(other, segment, crossing);
                    }
                }
                active.Add(segment);
            }
        }

        private static void AddCrossing(LinkSegment segment, LinkSegment crossed, Point point)
        {
            Link link = segment.Link;
            List<LinkSegmentPoint> list = link.SegmentCrossings[segment.Number];
            if (list == null)
            {
                list = new List<LinkSegmentPoint>();
                link.SegmentCrossings[segment.Number] = list;
            }
            list.Add(new LinkSegmentPoint(crossed.Link, crossed.Number, point));
            link.NeedsRender = true;
        }

        /// <summary>
        /// True when the two segments cross at a point inside both of them
        /// </summary>
        private static bool Crosses(LinkSegment s1, LinkSegment s2, out Point crossing)
        {
            crossing = new Point();
            Vector d1 = s1.P2 - s1.P1;
            Vector d2 = s2.P2 - s2.P1;
            double denom = Vector.CrossProduct(d1, d2);
            if (denom == 0)
                return false;
            Vector start = s2.P1 - s1.P1;
            double t = Vector.CrossProduct(start, d2) / denom;
            double u = Vector.CrossProduct(start, d1) / denom;
            if (t <= 0 || t >= 1 || u <= 0 || u >= 1)
                return false;
            crossing = s1.P1 + t * d1;
            return true;
        }

        private partial class JoinPoint
        {
            /// <summary>
            /// True when the point starts its segment
            /// </summary>
            internal bool IsStart()
            {
                return this.kind == PointKind.Start;
            }

            /// <summary>
            /// True when the point ends its segment
            /// </summary>
            internal bool IsEnd()
            {
                return this.kind == PointKind.End;
            }

            /// <summary>
            /// Returns the other end of the point's segment
            /// </summary>
            internal Point OtherEnd()
            {
                return this.Segment.P1 == this.Point ? this.Segment.P2 : this.Segment.P1;
            }
        }
    }
}
