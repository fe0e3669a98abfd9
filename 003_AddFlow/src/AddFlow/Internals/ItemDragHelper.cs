using System;
using System.Linq;
using System.Windows;

namespace AddFlow.Internals
{
    using Norritia.WPF.Flow;

    /// <summary>
    /// Moves the selected items while the mouse drags them. snappedMousePoint of the control holds
    /// the point the items were last moved to; each call moves them by the distance from it.
    /// </summary>
    internal static class ItemDragHelper
    {
        /// <summary>
        /// Moves the selected items so they follow the mouse at point (diagram coordinates). The
        /// first move of a drag asks the SelectedItemsLayouting handlers, sets IsMoving and opens
        /// an ItemLayout action, so one undo takes the whole drag back. Nodes and captions move
        /// along the axes they allow, and never to negative coordinates; the inner points of
        /// selected links move with them.
        /// </summary>
        internal static void MoveItems(AddFlow addFlow, Point point)
        {
            Point target = addFlow.GridSnap ? addFlow.SnapToGrid(point) : point;
            double dx = target.X - addFlow.snappedMousePoint.X;
            double dy = target.Y - addFlow.snappedMousePoint.Y;
            if (dx == 0 && dy == 0)
                return;

            if (!addFlow.IsMoving)
            {
                if (addFlow.ConfirmSelectedItemsLayout())
                    return;
                addFlow.IsMoving = true;
                addFlow.TaskManager.StartAction(Action.ItemLayout);
                // The pins stay hidden until the move ends.
                if (addFlow.pinAdorner != null)
                    addFlow.HidePinAdorner();
            }

            ContentItem[] contentItems = addFlow.SelectedItems.OfType<ContentItem>().ToArray();
            Link[] links = addFlow.SelectedItems.OfType<Link>().ToArray();

            // The move is cut so that the item nearest to the top or left edge stops there.
            foreach (ContentItem item in contentItems)
            {
                if (item.IsXMoveable)
                    dx = Math.Max(dx, -item.Location.X);
                if (item.IsYMoveable)
                    dy = Math.Max(dy, -item.Location.Y);
            }
            foreach (Link link in links)
            {
                for (int i = 1; i < link.Points.Count - 1; i++)
                {
                    dx = Math.Max(dx, -link.Points[i].X);
                    dy = Math.Max(dy, -link.Points[i].Y);
                }
            }

            foreach (ContentItem item in contentItems)
            {
                Point location = item.Location;
                item.Location = new Point(location.X + (item.IsXMoveable ? dx : 0), location.Y + (item.IsYMoveable ? dy : 0));
            }
            foreach (Link link in links)
            {
                if (link.Points.Count <= 2 || link.AddFlow == null)
                    continue;
                if (addFlow.TaskManager.IsRecording)
                    addFlow.TaskManager.SubmitTask(new LinkStretchTask(link));
                for (int i = 1; i < link.Points.Count - 1; i++)
                    link.Points[i] = new Point(link.Points[i].X + dx, link.Points[i].Y + dy);
                // The ends follow the moved points: aligned again, and cut at the node borders.
                link.RefreshRoute();
                link.UpdateBounds();
                if (link.IsSelected && link.LinkAdorner != null)
                    link.LinkAdorner.Reposition(addFlow);
            }

            addFlow.snappedMousePoint = new Point(addFlow.snappedMousePoint.X + dx, addFlow.snappedMousePoint.Y + dy);
        }

        /// <summary>
        /// Ends the drag: clears IsMoving, closes the action of the drag and stops auto scrolling.
        /// </summary>
        internal static void EndMove(AddFlow addFlow)
        {
            if (!addFlow.IsMoving)
                return;
            addFlow.IsMoving = false;
            addFlow.TaskManager.EndAction();
            addFlow.AutoScrollManager.Stop();
            // The pins, not shown during the move, are shown again at their new place.
            foreach (ContentItem item in addFlow.SelectedItems.OfType<ContentItem>())
            {
                if (item.adorner != null)
                    item.adorner.Reposition(addFlow);
            }
            // Link jumps are not drawn during a move; they are worked out again now.
            addFlow.jumpsDirty = true;
            addFlow.RefreshGraphBounds();
            addFlow.InvalidateMeasure();
        }
    }
}
