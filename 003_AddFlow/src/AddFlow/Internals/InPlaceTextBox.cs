using System;
using System.Windows;
using System.Windows.Input;
using System.Windows.Controls;
using System.Windows.Media;

namespace AddFlow.Internals
{
    using Norritia.WPF.Flow;

    /// <summary>
    /// The editable textbox used for in-place text editor
    /// </summary>
    internal class InPlaceTextBox : TextBox
    {
        private InPlaceTextboxAdorner textboxAdorner;
        private bool escapeWasPressed = false;
        private ContentItem contentItem;

        private InPlaceTextBox() { }

        /// <summary>
        /// If the item is not attached to a control, the box is left unplaced and unstyled.
        /// </summary>
        internal InPlaceTextBox(InPlaceTextboxAdorner textboxAdorner, ContentItem contentItem)
        {
            escapeWasPressed = false;
            this.ContentItem = contentItem;
            this.textboxAdorner = textboxAdorner;

            AddFlow flow = this.ContentItem.AddFlow;
            if (flow == null)
                return;

            Rect rect = this.ContentItem.Bounds;

            // Rotation pivot is taken before the bounds are inflated and trimmed by the margins,
            // so it is the centre of the item's own size.
            Point center = new Point(rect.Width / 2, rect.Height / 2);

            // Only the position is scaled here; size is scaled later by the ScaleTransform.
            // Example: X 100 at zoom 2 gives Left 200, while Width 50 stays 50 and renders as 100.
            double closestZoom = flow.Zoom;
            rect.X = rect.X * closestZoom;
            rect.Y = rect.Y * closestZoom;

            // Grows the box by half the stroke plus one on each side so the text box covers the
            // item's border. Example: stroke 2 widens each edge by 2.
            rect.Inflate(this.ContentItem.StrokeThickness / 2 + 1, this.ContentItem.StrokeThickness / 2 + 1);

            rect.X = rect.X + this.ContentItem.TextMargin.Left;
            rect.Y = rect.Y + this.ContentItem.TextMargin.Top;
            // Clamped at zero so margins wider than the item cannot give a negative width, which
            // WPF rejects.
            rect.Width = Math.Max(0, rect.Width - this.ContentItem.TextMargin.Left - this.ContentItem.TextMargin.Right);
            rect.Height = Math.Max(0, rect.Height - this.ContentItem.TextMargin.Top - this.ContentItem.TextMargin.Bottom);

            Canvas.SetLeft(this, rect.Left);
            Canvas.SetTop(this, rect.Top);
            this.Width = rect.Width;
            this.Height = rect.Height;

            TransformGroup transformGroup = new TransformGroup();
            // Rotation runs before scaling so the pivot stays in unscaled item coordinates.
            transformGroup.Children.Add(new RotateTransform(this.ContentItem.RotationAngle, center.X, center.Y));
            transformGroup.Children.Add(new ScaleTransform(closestZoom, closestZoom));
            this.RenderTransform = transformGroup;
            this.Name = "InPlaceRichTextBox";
            this.AcceptsReturn = true;

            this.Text = this.ContentItem.Text;
            this.FontFamily = this.ContentItem.FontFamily;
            this.FontSize = this.ContentItem.FontSize;
            this.FontStyle = this.ContentItem.FontStyle;
            this.FontWeight = this.ContentItem.FontWeight;
            this.FontStretch = this.ContentItem.FontStretch;
            this.Foreground = this.ContentItem.Foreground;

            this.Background = Brushes.White;
            this.TextWrapping = TextWrapping.Wrap;

            // Only the horizontal part of TextPosition is used; CenterBottom and every position
            // not listed fall back to centred text.
            switch (this.ContentItem.TextPosition)
            {
                case TextPosition.CenterBottom:
                    this.TextAlignment = TextAlignment.Center;
                    break;
                case TextPosition.LeftBottom:
                case TextPosition.LeftMiddle:
                case TextPosition.LeftTop:
                    this.TextAlignment = TextAlignment.Left;
                    break;
                case TextPosition.RightBottom:
                case TextPosition.RightMiddle:
                case TextPosition.RightTop:
                    this.TextAlignment = TextAlignment.Right;
                    break;
                default:
                    this.TextAlignment = TextAlignment.Center;
                    break;
            }
        }

        internal ContentItem ContentItem
        {
            get { return this.contentItem; }
            set { this.contentItem = value; }
        }

        protected override void OnGotFocus(RoutedEventArgs e)
        {
            base.OnGotFocus(e);

            this.SelectAll();
            // The caret is moved to the end after SelectAll.
            this.CaretIndex = this.Text.Length;
        }

        protected override void OnPreviewKeyDown(KeyEventArgs args)
        {
            if (args.Key == Key.Escape)
            {
                // Recorded so the lost-focus that follows does not also run the commit path.
                this.escapeWasPressed = true;
                if (this.ContentItem != null && this.ContentItem.AddFlow != null)
                {
                    // The false argument ends editing without taking the text.
                    this.textboxAdorner.EndEdit(this.ContentItem, false);
                }
            }
        }

        protected override void OnLostFocus(RoutedEventArgs args)
        {
            base.OnLostFocus(args);

            // The true argument ends editing and keeps the text, unless Escape was pressed first.
            if (!this.escapeWasPressed && this.ContentItem != null && this.ContentItem.AddFlow != null)
            {
                this.textboxAdorner.EndEdit(this.ContentItem, true);
            }
        }
    }
}
