using System.Windows;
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
        private AddFlow ui;
        /// <summary>
        /// By default only selectable items are hit-tested.
        /// </summary>
        private ItemSet hitTestMode = ItemSet.SelectableItems;      // ItemSet from which hit-testing
        private Item hitItem = null;                                // Result of the hit-test

        public HitTestContext(AddFlow addFlow)
        {
            this.ui = addFlow;
        }

        internal Item HitItem
        {
            get { return this.hitItem; }
            set { this.hitItem = value; }
        }
    }
}
