using System;
using System.Windows.Threading;

namespace AddFlow.Internals
{
    using Norritia.WPF.Flow;

    /// <summary>
    /// Timer used to delay the in-place text editing
    /// </summary>
    internal partial class EditTimer
    {
        private DispatcherTimer timer;
        private ContentItem contentItem;
        private InPlaceTextboxAdorner adorner;
        private AddFlow addFlow;

        /// <summary>
        /// The Tick handler lives on TimerState, so the timer reaches its owner and control through
        /// that object and not through a closure.
        /// </summary>
        internal EditTimer(AddFlow addFlow)
        {
            TimerState state = new TimerState();
            state.flow = addFlow;
            state.owner = this;
            this.addFlow = state.flow;

            this.timer = new DispatcherTimer();
            // The edit starts only after this delay, about half a second.
            this.timer.Interval = TimeSpan.FromMilliseconds(510);
            this.timer.Tick += new EventHandler(state.OnTick);
        }

        // State shared with the timer tick handler
        private sealed partial class TimerState
        {
            public EditTimer owner;
            public AddFlow flow;

            public TimerState() { }
        }
    }
}
