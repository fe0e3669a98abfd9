using System.Windows;
using System.Windows.Media;

namespace AddFlow.Internals
{
    using Norritia.WPF.Flow;

    /// <summary>
    /// Undo step for a removed link. It keeps the link's stacking value, its points and the scroll
    /// position, so putting the link back restores all three.
    /// </summary>
    internal class LinkRemoveTask : Task
    {
        private int zOrder;
        private double horizontalOffset;
        private double verticalOffset;
        private PointCollection savedPoints = new PointCollection();

        /// <summary>
        /// Everything is captured here, before the removal happens.
        /// </summary>
        internal LinkRemoveTask(Link link)
        {
            Code = Action.LinkRemove;
            Item = link;
            AddFlow = link.AddFlow;

            zOrder = link.ZIndex;
            if (link.Points != null)
                foreach (Point point in link.Points)
                    savedPoints.Add(point);

            if (AddFlow != null)
            {
                horizontalOffset = AddFlow.HorizontalOffset;
                verticalOffset = AddFlow.VerticalOffset;
            }
        }

        public override void Redo()
        {
            if (AddFlow == null)
                return;

            Link link = Item as Link;

            double hOffset = AddFlow.HorizontalOffset;
            double vOffset = AddFlow.VerticalOffset;

            AddFlow.RemoveLinkInternal(link);

            AddFlow.SetHorizontalOffset(horizontalOffset);
            AddFlow.SetVerticalOffset(verticalOffset);

            horizontalOffset = hOffset;
            verticalOffset = vOffset;
        }

        public override void Undo()
        {
            if (AddFlow == null)
                return;

            Link link = Item as Link;

            double hOffset = AddFlow.HorizontalOffset;
            double vOffset = AddFlow.VerticalOffset;

            // Adding the link routes it anew, so the saved points are put back afterwards.
            AddFlow.AddLinkInternal(link);
            if (link.Points != null && savedPoints.Count > 0)
            {
                link.Points.Clear();
                foreach (Point point in savedPoints)
                    link.Points.Add(point);
                link.UpdateBounds();
                link.Refresh();
            }
            link.ZIndex = zOrder;
            AddFlow.jumpsDirty = true;

            AddFlow.SetHorizontalOffset(horizontalOffset);
            AddFlow.SetVerticalOffset(verticalOffset);

            horizontalOffset = hOffset;
            verticalOffset = vOffset;
        }
    }
}
