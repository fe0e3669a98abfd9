using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Media;

namespace AddFlow.Internals
{
    using Norritia.WPF.Flow;

    /// <summary>
    /// Draws the in-place TextBox over the AddFlow
    /// </summary>
    internal partial class InPlaceTextboxAdorner : Adorner
    {
        private AddFlow parentFlow;
        private Canvas child;
        private VisualCollection descendants;
        private ContentItem contentItem;
        private InPlaceTextBox textBox;

        /// <summary>
        /// The adorner owns one Canvas as its only visual child; the text box is placed on it once
        /// the adorner is loaded.
        /// </summary>
        internal InPlaceTextboxAdorner(AddFlow addFlow, ContentItem contentItem)
            : base(addFlow)
        {
            // Some common initialization
            this.parentFlow = addFlow;
            this.contentItem = contentItem;

            this.child = new Canvas();
            this.descendants = new VisualCollection(this);
            int i = descendants.Add(this.child);

            this.Loaded += new RoutedEventHandler(this.InPlaceTextboxAdorner_Loaded);
        }

        private void InPlaceTextboxAdorner_Loaded(object sender, RoutedEventArgs e)
        {
            // Waits for Loaded because the box needs the adorner in the visual tree before it is
            // built.
            this.ShowTextBox(contentItem);
        }

        protected override int VisualChildrenCount
        {
            get { return this.descendants.Count; }
        }

        protected override Visual GetVisualChild(int index)
        {
            return this.descendants[index];
        }

        protected override Size ArrangeOverride(Size finalSize)
        {
            // The canvas is arranged to the control's full actual size, not finalSize, so Canvas
            // coordinates line up with the control.
            this.child.Arrange(new Rect(0, 0, this.parentFlow.ActualWidth, this.parentFlow.ActualHeight));

            return finalSize;
        }
    }
}
