using System;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Markup;
using System.Windows.Media;
using System.Xml;

namespace AddFlow.Internals
{
    using Norritia.WPF.Flow;

    /// <summary>
    /// Displays a hint message over the AddFlow
    /// </summary>
    internal partial class HintAdorner : Adorner
    {
        /// <summary>
        /// The canvas is the adorner's only visual child; the message goes on it.
        /// </summary>
        private Canvas adornerCanvas;                               // Canvas where we draw the message
        private VisualCollection descendants;                       // Container for adorner canvas

        /// <summary>
        /// Creates a new hint adorner
        /// </summary>
        /// <param name="addFlow">Parent AddFlow</param>
        internal HintAdorner(AddFlow addFlow) : base(addFlow)
        {
            this.adornerCanvas = new Canvas();
            this.descendants = new VisualCollection(this);
            int i = descendants.Add(this.adornerCanvas);

            // Draw a message
            Run runTranslated = new Run(this.oh());
            TextBlock test = new TextBlock(new Italic(runTranslated));
            test.Opacity = 0.7;
            test.FontSize = 12;
            // The brush is parsed from XAML each time an adorner is built.
            test.Foreground = XamlReader.Load(XmlReader.Create(new StringReader(
                    @"<LinearGradientBrush xmlns=""http://schemas.microsoft.com/winfx/2006/xaml/presentation"" StartPoint=""0,0"" EndPoint=""1,1"">
                        <GradientStop Offset=""0"" Color=""Indigo"" />
                        <GradientStop Offset=""1"" Color=""Blue"" />
                      </LinearGradientBrush>"))) as Brush;

            int j = adornerCanvas.Children.Add(test);

            Random rnd = new Random();
            // Horizontal start varies at random between 0 and 10 pixels each time the adorner is
            // built.
            Canvas.SetLeft(test, 10 * rnd.NextDouble());
            Canvas.SetTop(test, 0);
        }

        #region Adorner override 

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
            // The canvas fills whatever size the adorner is arranged to.
            this.adornerCanvas.Arrange(new Rect(finalSize));

            return finalSize;
        }

        #endregion
    }
}
