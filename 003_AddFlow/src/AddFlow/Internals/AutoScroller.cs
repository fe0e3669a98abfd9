using System;
using System.Windows;
using System.Windows.Input;
using System.Windows.Threading;

namespace AddFlow.Internals
{
    using Norritia.WPF.Flow;

    /// <summary>
    /// Scrolls the view while something is dragged near or past its edges. While the mouse is in
    /// that zone a timer runs, and on each tick the drag's own handler calls GetScrollDelta, which
    /// scrolls one step and returns by how much the diagram moved under the mouse.
    /// </summary>
    internal class AutoScroller
    {
        /// <summary>
        /// Width of the zone along the edges of the view, and the step of one tick, in pixels
        /// </summary>
        private const double EdgeZone = 10;
        private const double Step = 10;

        private DispatcherTimer timer;
        private EventHandler tickHandler;

        internal AutoScroller()
        {
            this.timer = new DispatcherTimer();
            this.timer.Interval = TimeSpan.FromMilliseconds(50);
        }

        /// <summary>
        /// Starts auto scrolling, with handler called on each tick, when the mouse is in the edge
        /// zone of the view and the control allows it; otherwise stops it. Returns true while auto
        /// scrolling: the tick handler then moves what is dragged.
        /// </summary>
        internal bool TryAutoScroll(AddFlow addFlow, EventHandler handler)
        {
            Vector direction = GetDirection(addFlow, true);
            if (!addFlow.CanDragScroll || direction.LengthSquared == 0)
            {
                Stop();
                return false;
            }
            if (this.tickHandler != handler)
            {
                if (this.tickHandler != null)
                    this.timer.Tick -= this.tickHandler;
                this.tickHandler = handler;
                this.timer.Tick += this.tickHandler;
            }
            if (!this.timer.IsEnabled)
                this.timer.Start();
            return true;
        }

        /// <summary>
        /// Scrolls one step towards the edge zone the mouse is in (along X only when horizontal
        /// is true) and returns how far the view moved, in diagram units. Out of the zone it stops
        /// auto scrolling and returns (0, 0).
        /// </summary>
        internal Point GetScrollDelta(AddFlow addFlow, bool horizontal)
        {
            Vector direction = GetDirection(addFlow, horizontal);
            if (direction.LengthSquared == 0)
            {
                Stop();
                return new Point(0, 0);
            }
            double h = addFlow.HorizontalOffset;
            double v = addFlow.VerticalOffset;
            if (direction.X != 0)
                addFlow.SetHorizontalOffset(h + direction.X * Step);
            if (direction.Y != 0)
                addFlow.SetVerticalOffset(v + direction.Y * Step);
            // The offsets are clamped by the control, so the move actually made is returned.
            double zoom = addFlow.Zoom;
            return new Point((addFlow.HorizontalOffset - h) / zoom, (addFlow.VerticalOffset - v) / zoom);
        }

        /// <summary>
        /// Stops auto scrolling
        /// </summary>
        internal void Stop()
        {
            this.timer.Stop();
            if (this.tickHandler != null)
            {
                this.timer.Tick -= this.tickHandler;
                this.tickHandler = null;
            }
        }

        /// <summary>
        /// (-1, 0 or 1, -1, 0 or 1): the edges of the view the mouse is near or past
        /// </summary>
        private static Vector GetDirection(AddFlow addFlow, bool horizontal)
        {
            Rect view = addFlow.GetViewportDiagramRect();
            if (view.IsEmpty || double.IsInfinity(view.Width) || double.IsInfinity(view.Height))
                return new Vector(0, 0);
            Point p = Mouse.GetPosition(addFlow);
            double zone = EdgeZone / addFlow.Zoom;
            double x = 0, y = 0;
            if (horizontal)
            {
                if (p.X < view.Left + zone)
                    x = -1;
                else if (p.X > view.Right - zone)
                    x = 1;
            }
            if (p.Y < view.Top + zone)
                y = -1;
            else if (p.Y > view.Bottom - zone)
                y = 1;
            return new Vector(x, y);
        }
    }
}
