using System;

namespace AddFlow.Internals
{
    using Norritia.WPF.Flow;

    internal static partial class ToolTipHelper
    {
        /// <summary>
        /// End of the show delay: the tooltip of the item under the mouse is shown, and its
        /// content handed to the content provider.
        /// </summary>
        static void OnShowTipDelayIsOver(object sender, EventArgs e)
        {
            showTimer.Stop();
            Item item = tipItem as Item;
            if (item == null || item.Tooltip == null)
                return;
            if (contentProvider != null)
                contentProvider(item.Tooltip);
            toolTip.Content = item.Tooltip;
            toolTip.IsOpen = true;
        }

        /// <summary>
        /// Stops the show delay and closes the tooltip
        /// </summary>
        internal static void HideToolTip(object sender, object e)
        {
            showTimer.Stop();
            toolTip.IsOpen = false;
            tipItem = null;
        }
    }
}
