using System.Windows;

namespace AddFlow.Internals
{
    using Norritia.WPF.Flow;

    /// <summary>
    /// Pans the view while the mouse is dragged: position holds the last mouse position, in the
    /// coordinates of the control's ScrollOwner.
    /// </summary>
    internal class DragState
    {
        private Point position;

        internal void BeginPan(AddFlow addFlow)
        {
            this.position = addFlow.scrollOwnerMousePoint;
        }

        /// <summary>
        /// Scrolls by the distance the mouse moved since the last call, against the move, so the
        /// diagram follows the mouse.
        /// </summary>
        internal void Pan(AddFlow addFlow, Point point)
        {
            addFlow.SetHorizontalOffset(addFlow.HorizontalOffset - (point.X - this.position.X));
            addFlow.SetVerticalOffset(addFlow.VerticalOffset - (point.Y - this.position.Y));
            this.position = point;
        }

        internal void EndPan(AddFlow addFlow)
        {
            // The items that came into view are drawn at the next measure.
            addFlow.InvalidateMeasure();
        }
    }
}
