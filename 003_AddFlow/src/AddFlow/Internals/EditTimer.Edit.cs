using System;
using System.Windows.Documents;

namespace AddFlow.Internals
{
    using Norritia.WPF.Flow;

    internal partial class EditTimer
    {
        /// <summary>
        /// Starts the delay after which the item clicked, the control's HitItem, is edited in
        /// place.
        /// </summary>
        internal void Start()
        {
            this.timer.Stop();
            this.contentItem = this.addFlow.HitItem as ContentItem;
            if (this.contentItem != null)
                this.timer.Start();
        }

        /// <summary>
        /// Stops the delay, and ends the edit in progress, keeping its text.
        /// </summary>
        internal void Stop()
        {
            this.timer.Stop();
            if (this.adorner != null && this.contentItem != null && this.contentItem.IsEditing)
                this.adorner.EndEdit(this.contentItem, true);
        }

        /// <summary>
        /// Shows the in-place editor over the item; ContentItem.BeginEdit calls it.
        /// </summary>
        internal void BeginInPlaceEditOfNode(ContentItem item)
        {
            AdornerLayer layer = AdornerLayer.GetAdornerLayer(this.addFlow);
            if (layer == null)
            {
                // Nothing can show the editor: the edit ends at once.
                item.CancelEdit();
                return;
            }
            this.contentItem = item;
            this.adorner = new InPlaceTextboxAdorner(this.addFlow, item);
            layer.Add(this.adorner);
        }

        /// <summary>
        /// Takes the in-place editor away; ContentItem.EndEdit and CancelEdit call it.
        /// </summary>
        internal void EndInPlaceEditOfNode()
        {
            if (this.adorner != null)
            {
                AdornerLayer layer = AdornerLayer.GetAdornerLayer(this.addFlow);
                if (layer != null)
                    layer.Remove(this.adorner);
                this.adorner = null;
            }
            this.contentItem = null;
        }

        private sealed partial class TimerState
        {
            /// <summary>
            /// Tick of the delay: the item is edited if it is still selected and editable.
            /// </summary>
            internal void OnTick(object sender, EventArgs e)
            {
                this.owner.timer.Stop();
                ContentItem item = this.owner.contentItem;
                if (item != null && item.IsSelected && item.IsEditable && this.flow.CanEditContentItem)
                    item.BeginEdit();
            }
        }
    }
}
