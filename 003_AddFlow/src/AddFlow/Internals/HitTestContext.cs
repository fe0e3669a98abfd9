using System.Windows;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Windows.Media.Effects;

namespace AddFlow.Internals
{
    using Norritia.WPF.Flow;

    /// <summary>
    /// Keeps the item found by the last hit test; HitItem stays null until a result is stored.
    /// </summary>
    internal class HitTestContext
    {
        private AddFlow addFlow;
        /// <summary>
        /// By default only selectable items are hit-tested.
        /// </summary>
        private ItemSet hitTestMode = ItemSet.SelectableItems;      // ItemSet from which hit-testing
        private Item hitItem = null;                                // Result of the hit-test

        public HitTestContext(AddFlow addFlow)
        {
            this.addFlow = addFlow;
        }

        internal Item HitItem
        {
            get { return this.hitItem; }
            set { this.hitItem = value; }
        }

        /// <summary>
        /// Returns the topmost item at the point (diagram coordinates), or null, and keeps it in
        /// HitItem. Nodes and captions are hit inside their shape, links within their selection
        /// area. Items hidden from hit testing, and with SelectableItems the unselectable ones, are
        /// passed over.
        /// </summary>
        internal Item HitTest(Point point, ItemSet itemSet)
        {
            this.hitTestMode = itemSet;
            this.hitItem = null;
            // Items are in stacking order, so the last one is on top.
            for (int i = this.addFlow.Items.Count - 1; i >= 0; i--)
            {
                Item item = this.addFlow.Items[i];
                if (!item.IsHitTestVisible)
                    continue;
                if (this.hitTestMode == ItemSet.SelectableItems && !item.IsSelectable)
                    continue;
                if (Contains(item, point))
                {
                    this.hitItem = item;
                    break;
                }
            }
            return this.hitItem;
        }

        internal static bool Contains(Item item, Point point)
        {
            ContentItem contentItem = item as ContentItem;
            if (contentItem != null)
            {
                // The shape is drawn rotated around the centre of the bounds, so the point is
                // turned back before it is tested against the unrotated shape.
                Rect bounds = contentItem.Bounds;
                Point p = GeometryPointExtractor.RotatePoint(point, GeometryPointExtractor.GetCenter(bounds), -contentItem.RotationAngle);
                Geometry geometry = contentItem.CreateContentGeometry(contentItem.Geometry, bounds);
                return geometry.FillContains(p);
            }
            // A link is hit on its drawing, whose transparent pen widens it to the selection area.
            if (item.Visual == null)
                return false;
            return VisualTreeHelper.HitTest(item.Visual, point) != null;
        }
    }
}
