using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;

namespace AddFlow.Internals
{
    using Norritia.WPF.Flow;

    internal partial class NodeAdorner
    {
        /// <summary>
        /// Size of a handle on the screen, in pixels
        /// </summary>
        private const double HandleSize = 7;

        /// <summary>
        /// Where each resize handle sits on the bounds, in HandleIndex order: the corners and the
        /// middles of the sides, clockwise from the top left corner.
        /// </summary>
        private static readonly Point[] HandlePositions =
        {
            new Point(0, 0), new Point(0.5, 0), new Point(1, 0), new Point(1, 0.5),
            new Point(1, 1), new Point(0.5, 1), new Point(0, 1), new Point(0, 0.5)
        };

        private static readonly Cursor[] HandleCursors =
        {
            Cursors.SizeNWSE, Cursors.SizeNS, Cursors.SizeNESW, Cursors.SizeWE,
            Cursors.SizeNWSE, Cursors.SizeNS, Cursors.SizeNESW, Cursors.SizeWE
        };

        /// <summary>
        /// Angle of the item when a rotation began
        /// </summary>
        private double startAngle;

        /// <summary>
        /// Builds the handles: eight resize handles when the item can be resized, and a rotation
        /// handle above it when it can be rotated.
        /// </summary>
        private void CreateHandles(AddFlow flow)
        {
            thumbs = new List<Thumb>();
            if (ContentItem.IsXSizeable || ContentItem.IsYSizeable)
            {
                for (int i = 0; i < HandlePositions.Length; i++)
                {
                    Thumb thumb = NewThumb(flow, flow.ResizeHandleStyle);
                    thumb.Cursor = HandleCursors[i];
                    thumb.DragStarted += ResizeHandleBeginDrag;
                    thumb.DragDelta += ResizeHandleDrag;
                    thumb.DragCompleted += ResizeHandleEndDrag;
                    thumbs.Add(thumb);
                }
            }
            if (ContentItem.IsRotatable)
            {
                rotateThumb = NewThumb(flow, flow.RotateHandleStyle);
                rotateThumb.Cursor = Cursors.Hand;
                rotateThumb.DragStarted += RotateHandleBeginDrag;
                rotateThumb.DragDelta += RotateHandleDrag;
                rotateThumb.DragCompleted += RotateHandleEndDrag;
            }
            Reposition(flow);
        }

        private Thumb NewThumb(AddFlow flow, Style style)
        {
            Thumb thumb = new Thumb();
            if (style != null)
                thumb.Style = style;
            // The adorner is drawn at the control's zoom, so the size is divided by it.
            thumb.Width = HandleSize / flow.Zoom;
            thumb.Height = HandleSize / flow.Zoom;
            canvas.Children.Add(thumb);
            return thumb;
        }

        /// <summary>
        /// Returns the centre of a handle, in diagram coordinates
        /// </summary>
        private Point HandleCenter(Thumb thumb)
        {
            return new Point(Canvas.GetLeft(thumb) + thumb.Width / 2, Canvas.GetTop(thumb) + thumb.Height / 2);
        }

        private static void PlaceThumb(Thumb thumb, Point center)
        {
            Canvas.SetLeft(thumb, center.X - thumb.Width / 2);
            Canvas.SetTop(thumb, center.Y - thumb.Height / 2);
        }

        /// <summary>
        /// Places the handles on the item's current bounds, turned by its rotation angle. Outside
        /// a resize or a rotation the pins of a node are shown again at their new place.
        /// </summary>
        internal void Reposition(AddFlow flow)
        {
            Rect bounds = ContentItem.Bounds;
            Point center = GeometryPointExtractor.GetCenter(bounds);
            double angle = ContentItem.RotationAngle;
            for (int i = 0; i < thumbs.Count; i++)
            {
                Point p = new Point(bounds.Left + bounds.Width * HandlePositions[i].X, bounds.Top + bounds.Height * HandlePositions[i].Y);
                PlaceThumb(thumbs[i], GeometryPointExtractor.RotatePoint(p, center, angle));
            }
            if (rotateThumb != null)
            {
                Point p = new Point(center.X, bounds.Top - RotatingFlagSpace * rotateThumb.Height);
                PlaceThumb(rotateThumb, GeometryPointExtractor.RotatePoint(p, center, angle));
            }
            if (!flow.IsResizing && !flow.IsRotating && !flow.IsMoving)
                ShowPins(flow);
        }

        /// <summary>
        /// Shows the pins of the node, from which links are drawn
        /// </summary>
        private void ShowPins(AddFlow flow)
        {
            Node node = ContentItem as Node;
            if (node == null || !node.IsSelected || !flow.CanDrawLink)
                return;
            if (flow.pinAdorner != null)
                flow.HidePinAdorner();
            flow.ShowPinAdorner(node);
        }

        internal void ShowAdorner()
        {
            Visibility = Visibility.Visible;
        }

        internal void HideAdorner()
        {
            Visibility = Visibility.Hidden;
        }

        #region Resize

        /// <summary>
        /// Begins a resize. isCancelled is set when a SelectedItemsLayouting handler cancels it.
        /// </summary>
        private void BeginResize(AddFlow flow, Point point)
        {
            isCancelled = flow.ConfirmSelectedItemsLayout();
            if (isCancelled)
                return;
            ContentItem.StartBounds = ContentItem.Bounds;
            startPosition = point;
            flow.TaskManager.StartAction(Norritia.WPF.Flow.Action.ItemLayout);
        }

        /// <summary>
        /// Resizes the item so that the dragged handle is at point, the opposite side staying
        /// where it was when the resize began. Only the axes the item allows change, and the
        /// bounds stay in the positive area.
        /// </summary>
        private void ResizeTo(AddFlow flow, Point point, HandleIndex handle)
        {
            // Kept for the auto-scroll ticks, which resize from the last point.
            mousePosition = point;
            int h = (int)handle;
            if (isCancelled || h < 0 || h >= HandlePositions.Length)
                return;

            Rect start = ContentItem.StartBounds;
            // The handles turn with the item, so the point is turned back into its frame.
            Point p = GeometryPointExtractor.RotatePoint(point, GeometryPointExtractor.GetCenter(start), -ContentItem.RotationAngle);
            double left = start.Left, top = start.Top, right = start.Right, bottom = start.Bottom;
            if (ContentItem.IsXSizeable)
            {
                if (HandlePositions[h].X == 0)
                    left = Math.Max(0, Math.Min(p.X, right));
                else if (HandlePositions[h].X == 1)
                    right = Math.Max(p.X, left);
            }
            if (ContentItem.IsYSizeable)
            {
                if (HandlePositions[h].Y == 0)
                    top = Math.Max(0, Math.Min(p.Y, bottom));
                else if (HandlePositions[h].Y == 1)
                    bottom = Math.Max(p.Y, top);
            }
            ContentItem.Location = new Point(left, top);
            ContentItem.Size = new Size(right - left, bottom - top);
        }

        /// <summary>
        /// Ends a resize
        /// </summary>
        private void EndResize(AddFlow flow)
        {
            if (!isCancelled)
                flow.TaskManager.EndAction();
            isCancelled = false;
            flow.AutoScrollManager.Stop();
            Reposition(flow);
            ShowPins(flow);
            flow.jumpsDirty = true;
            flow.RefreshGraphBounds();
            flow.InvalidateMeasure();
        }

        #endregion

        #region Rotation

        /// <summary>
        /// Begins a rotation from mousePosition. isCancelled is set when a SelectedItemsRotating handler
        /// cancels it.
        /// </summary>
        private void BeginRotate(AddFlow flow)
        {
            isCancelled = flow.ConfirmSelectedItemsRotate();
            if (isCancelled)
                return;
            startPosition = mousePosition;
            startAngle = ContentItem.RotationAngle;
            flow.TaskManager.StartAction(Norritia.WPF.Flow.Action.NodeRotate);
        }

        /// <summary>
        /// Turns the item around its centre by the angle the mouse has turned since the rotation
        /// began.
        /// </summary>
        private void RotateTo(AddFlow flow, Point point)
        {
            if (isCancelled)
                return;
            Point center = GeometryPointExtractor.GetCenter(ContentItem.Bounds);
            double a0 = Math.Atan2(startPosition.Y - center.Y, startPosition.X - center.X);
            double a1 = Math.Atan2(point.Y - center.Y, point.X - center.X);
            double angle = (startAngle + (a1 - a0) * 180 / Math.PI) % 360;
            if (angle < 0)
                angle += 360;
            ContentItem.RotationAngle = angle;
        }

        /// <summary>
        /// Ends a rotation
        /// </summary>
        private void EndRotate(AddFlow flow)
        {
            if (!isCancelled)
                flow.TaskManager.EndAction();
            isCancelled = false;
            Reposition(flow);
            ShowPins(flow);
            flow.jumpsDirty = true;
            flow.InvalidateMeasure();
        }

        #endregion
    }
}
