using System;
using System.Collections;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Documents;
using System.Windows.Media;
using System.Windows.Shapes;

namespace AddFlow.Internals
{
    using Norritia.WPF.Flow;

    internal partial class LinkPathEditor
    {
        private ComparableList pointList;
        private SegmentList segmentList = new SegmentList();

        internal LinkPathEditor() { }

        // Represents a point where link segments start, end or join
        private partial class JoinPoint
        {
            private PointKind kind;
            private Point point;
            private LinkSegment segment;
            private LinkSegment segment1;
            private LinkSegment segment2;

            /// <summary>
            /// Marks the point where a segment starts or ends; only Segment is set and
            /// Segment1/Segment2 stay null.
            /// </summary>
            internal JoinPoint(LinkSegment segment, Point point, bool isStart)
            {
                this.Segment = segment;
                this.Point = point;
                this.kind = isStart ? PointKind.Start : PointKind.End;
            }

            /// <summary>
            /// Marks a point shared by two segments; Segment stays null, which the comparer checks.
            /// </summary>
            internal JoinPoint(LinkSegment segment1, LinkSegment segment2, Point point)
            {
                this.Segment1 = segment1;
                this.Segment2 = segment2;
                this.Point = point;
                this.kind = PointKind.Between;
            }

            internal Point Point
            {
                get { return this.point; }
                private set { this.point = value; }
            }

            internal LinkSegment Segment
            {
                get { return this.segment; }
                private set { this.segment = value; }
            }

            internal LinkSegment Segment1
            {
                get { return this.segment1; }
                private set { this.segment1 = value; }
            }

            internal LinkSegment Segment2
            {
                get { return this.segment2; }
                private set { this.segment2 = value; }
            }

            /// <summary>
            /// Returns the string representation of JoinPoint
            /// </summary>
            /// <returns>The string representation</returns>
            public override string ToString()
            {
                // Coordinates are cut to whole numbers for display only.
                String coords = (int)this.Point.X + ResourceStrings.fi(786) + (int)this.Point.Y;
                String line;
                if (this.IsStart())
                {
                    line = ResourceStrings.fi(789) + coords + ResourceStrings.fi(794) + this.Segment.ToString();
                }
                else if (this.IsEnd())
                {
                    line = ResourceStrings.fi(797) + coords + ResourceStrings.fi(794) + this.Segment.ToString();
                }
                else
                {
                    line = ResourceStrings.fi(802) + coords + ResourceStrings.fi(794) + this.Segment1.ToString()
                        + ResourceStrings.fi(794) + this.Segment2.ToString();
                }
                return line;
            }

            internal enum PointKind
            {
                Start = 0,
                End = 1,
                Between = 2,
            }
        }

        // Represents a segment of the link
        private class LinkSegment
        {
            private Link link;  // Link to which this segment belongs
            private int number; // Number of the segment in the link
            private Point p1;   // The begin point of the segment
            private Point p2;   // The end point of the segment

            internal LinkSegment(Link link, int number, Point p1, Point p2)
            {
                this.Link = link;
                this.Number = number;
                this.P1 = p1;
                this.P2 = p2;
            }

            /// <summary>
            /// Link to which this segment belongs
            /// </summary>
            internal Link Link
            {
                get { return this.link; }
                private set { this.link = value; }
            }

            /// <summary>
            /// Number of the segment in the link
            /// </summary>
            internal int Number
            {
                get { return this.number; }
                private set { this.number = value; }
            }

            /// <summary>
            /// The begin point of the segment
            /// </summary>
            internal Point P1
            {
                get { return this.p1; }
                set { this.p1 = value; }
            }

            /// <summary>
            /// The end point of the segment
            /// </summary>
            internal Point P2
            {
                get { return this.p2; }
                set { this.p2 = value; }
            }

            /// <summary>
            /// Returns the string representation of LinkSegment
            /// </summary>
            /// <returns>The string representation</returns>
            public override string ToString()
            {
                // Throws if the link has no Org or Dst node.
                String line = this.Link.Org.Text + " - " + this.Link.Dst.Text;
                // The segment number is shown only when the link has more than two points.
                if (this.Link.Points.Count > 2)
                {
                    line += " - " + this.Number;
                }
                return line;
            }
        }

        // The list of link segments
        private class SegmentList
        {
            private List<LinkSegment> segments = new List<LinkSegment>();

            internal SegmentList()
            {
                this.segments.Clear();
            }

            /// <summary>
            /// Returns the string representation of SegmentList
            /// </summary>
            /// <returns>The string representation</returns>
            public override string ToString()
            {
                String str = "LinkPointSet [\n";
                foreach (LinkSegment seg in this.segments)
                {
                    str += "  " + seg.ToString() + "\n";
                }
                return str;
            }
        }

        // The comparer for join points
        private class PointOrderComparer : Comparer<Object>
        {
            /// <summary>
            /// Creates a new comparer
            /// </summary>
            public PointOrderComparer() { }

            /// <summary>
            /// Orders by X, then Y; on a tie, two end points are then ordered by the Y of their
            /// other end. Join points never tie-break and compare as equal. A non-JoinPoint
            /// argument throws.
            /// </summary>
            public override int Compare(Object o1, Object o2)
            {
                JoinPoint joinPoint1 = o1 as JoinPoint;
                JoinPoint joinPoint2 = o2 as JoinPoint;
                Point point1 = joinPoint1.Point;
                Point point2 = joinPoint2.Point;
                if (point1.X < point2.X)
                    return -1;
                if (point1.X > point2.X)
                    return 1;
                if (point1.Y < point2.Y)
                    return -1;
                if (point1.Y > point2.Y)
                    return 1;
                if (joinPoint1.Segment != null && joinPoint2.Segment != null)
                {
                    Point other1 = joinPoint1.OtherEnd();
                    Point other2 = joinPoint2.OtherEnd();
                    if (other1.Y < other2.Y)
                        return -1;
                    if (other1.Y > other2.Y)
                        return 1;
                    return 0;
                }
                return 0;
            }
        }
    }

    internal partial class LinkAdorner : Adorner
    {
        private StretchHandle stretchHandle;
        private int handleIndex;
        private AddFlow parentFlow;
        private Canvas adornerCanvas;
        private VisualCollection descendants;
        private Link currentLink;
        private List<Thumb> listThumbs;
        private bool isStretching = false;
        private Point beginStretchPoint;
        private Line simulatedLine;
        private Line simulatedLine2;

        internal LinkAdorner(AddFlow addFlow, Link link) : base(addFlow)
        {
            this.parentFlow = addFlow;
            this.adornerCanvas = new Canvas();
            this.descendants = new VisualCollection(this);
            int i = descendants.Add(this.adornerCanvas);

            this.currentLink = link;
            this.CreateHandles(this.parentFlow);

            this.Unloaded += new RoutedEventHandler(this.LinkAdorner_Unloaded);
        }

        #region Adorner override

        protected override int VisualChildrenCount
        {
            get { return this.descendants.Count; }
        }

        protected override Visual GetVisualChild(int index)
        {
            return this.descendants[index];
        }

        protected override Size ArrangeOverride(Size finalSize)
        {
            this.adornerCanvas.Arrange(new Rect(finalSize));
            return finalSize;
        }

        #endregion

        private void LinkAdorner_Unloaded(object sender, RoutedEventArgs e)
        {
            if (this.listThumbs != null)
            {
                foreach (Thumb thumb in this.listThumbs)
                {
                    thumb.DragStarted -= this.HandleBeginStretch;
                    thumb.DragDelta -= this.HandleStretch;
                    thumb.DragCompleted -= this.HandleEndStretch;
                }
            }
        }

        private void HandleBeginStretch(object sender, DragStartedEventArgs args)
        {
            // Raised before the drag begins so the scroll tick and other code can tell a stretch
            // is in progress.
            this.parentFlow.IsStretching = true;

            Thumb thumb = sender as Thumb;
            Point p = this.HandleCenter(thumb);
            // The start point is snapped too, so auto-scroll offsets are added to a grid point.
            if (this.parentFlow.GridSnap)
            {
                p = this.parentFlow.SnapToGrid(p);
            }
            this.beginStretchPoint = p;
            this.BeginStretch(this.parentFlow, thumb);
        }

        private void HandleStretch(object sender, DragDeltaEventArgs args)
        {
            Thumb thumb = sender as Thumb;
            Point p = this.HandleCenter(thumb);
            // The drag change is added to the handle position each time, not summed up since the
            // drag began.
            p.X += args.HorizontalChange;
            p.Y += args.VerticalChange;

            if (this.parentFlow.GridSnap)
            {
                p = this.parentFlow.SnapToGrid(p);
            }
            // While auto-scroll is running the tick handler moves the link, so the drag point is
            // used only when no scrolling is taking place.
            if (!this.parentFlow.AutoScrollManager.TryAutoScroll(this.parentFlow,
                    new EventHandler(this.TimerScrollOnTick)))
            {
                this.StretchTo(this.parentFlow, p);
            }
        }

        private void HandleEndStretch(object sender, DragCompletedEventArgs args)
        {
            // Cleared first so a scroll tick arriving late stops scrolling rather than moving the
            // link.
            this.parentFlow.IsStretching = false;

            Thumb thumb = sender as Thumb;
            this.EndStretch(this.parentFlow, thumb); 
        }

        private void TimerScrollOnTick(object sender, EventArgs args)
        {
            if (this.parentFlow.IsStretching)
            {
                bool autoHorizontalScroll = true;
                Point autoScroll = this.parentFlow.AutoScrollManager.GetScrollDelta(this.parentFlow, autoHorizontalScroll);
                // The link is moved to the stretch start point plus the scroll offset.
                Point p = new Point(beginStretchPoint.X + autoScroll.X, beginStretchPoint.Y + autoScroll.Y);

                this.StretchTo(this.parentFlow, p);
            }
            else
            {
                // Stops the scroll timer once stretching is over.
                this.parentFlow.AutoScrollManager.Stop();
            }
        }

        private enum StretchHandle
        {
            None = 0,
            Start = 1,
            Middle = 2,
            End = 3,
            Bend = 4,
            Tail = 5,
        }
    }
}
