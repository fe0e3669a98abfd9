using System.Windows;

namespace AddFlow.Internals
{
    using Norritia.WPF.Flow;

    /// <summary>
    /// Represents a graph point in the link
    /// </summary>
    internal class LinkSegmentPoint
    {
        /// <summary>
        /// A point on a link, tagged with the segment number it lies on; only Point can be changed
        /// after creation.
        /// </summary>
        private Link link = null;
        private int segment;
        private Point point;

        internal LinkSegmentPoint(Link link, int segment, Point point)
        {
            this.Link = link;
            this.Segment = segment;
            this.Point = point;
        }

        /// <summary>
        /// Link to which this point belongs
        /// </summary>
        internal Link Link
        {
            get { return this.link; }
            private set { this.link = value; }
        }

        internal int Segment
        {
            get { return this.segment; }
            private set { this.segment = value; }
        }

        internal Point Point
        {
            get { return this.point; }
            set { this.point = value; }
        }
    }
}
