/*
 * Draws the handles over one selected item and turns drags on them into resize and rotate steps on
 * the owning AddFlow control. Its only visual child is a canvas that holds the thumbs built by
 * CreateHandles. Each drag handler first checks that the item is set and selected, that the
 * control is set, and that the matching CanSizeItems or CanRotateNode switch is on. A resize or
 * rotate runs as Begin, then one To call per drag step, then End, and sets IsResizing or
 * IsRotating on the control in between. While the control auto-scrolls during a resize, a timer
 * tick takes over the resize steps.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Media;

namespace AddFlow.Internals
{
    using Norritia.WPF.Flow;

    internal partial class NodeAdorner : Adorner
    {
        #region Classes, Structures, Enumerations

        /// <summary>
        /// Names the thumbs by their place in the thumbs list, from 0 to 7; ResizeHandleDrag and
        /// TimerScrollOnTick cast thumbs.IndexOf(thumb) to this enum to tell ResizeTo which handle
        /// moves.
        /// </summary>
        private enum HandleIndex
        {
            Handle0 = 0,
            Handle1 = 1,
            Handle2 = 2,
            Handle3 = 3,
            Handle4 = 4,
            Handle5 = 5,
            Handle6 = 6,
            Handle7 = 7
        }

        #endregion

        #region Constants

        private const int RotatingFlagSpace = 3;

        #endregion

        #region Fields

        /// <summary>
        /// The adorned control, which is also passed to the base constructor; every drag handler
        /// reads its flags and calls back into it.
        /// </summary>
        private AddFlow addFlow;

        /// <summary>
        /// Position of the mouse when handling drag events
        /// </summary>
        private Point mousePosition, startPosition;

        /// <summary>
        /// A simple canvas container for holding a collection
        /// of UI elements i.e. this case the Thumbs
        /// </summary>
        private Canvas canvas;

        /// <summary>
        /// Collection of visuals to display.
        /// </summary>
        private VisualCollection visuals;

        /// <summary>
        /// The resize thumbs; their order in this list gives each one its HandleIndex.
        /// </summary>
        private List<Thumb> thumbs;

        /// <summary>
        /// Thumb for rotating
        /// </summary>
        private Thumb rotateThumb;

        /// <summary>
        /// The thumb of the last resize drag step, kept because the timer tick has no thumb of its
        /// own to tell ResizeTo which handle is moving.
        /// </summary>
        private Thumb currentThumb;
        private bool isCancelled;
        private ContentItem contentItem;

        #endregion

        #region Constructors

        internal NodeAdorner(AddFlow parent, ContentItem item)
            : base(parent)
        {
            addFlow = parent;

            // The canvas is the single entry of visuals, so VisualChildrenCount and GetVisualChild
            // expose only it, and the thumbs show through it.
            canvas = new Canvas();
            visuals = new VisualCollection(this);
            visuals.Add(canvas);

            this.ContentItem = item;
            CreateHandles(addFlow);
            // The handlers are removed again on Unloaded, so the thumbs stop calling into this
            // adorner.
            Unloaded += this.NodeAdorner_Unloaded;
        }

        #endregion

        #region ContentItem related

        internal ContentItem ContentItem
        {
            get
            {
                return contentItem;
            }
            set
            {
                contentItem = value;
            }
        }

        #endregion

        #region Children related

        protected override int VisualChildrenCount
        {
            get
            {
                return visuals.Count;
            }
        }

        protected override Visual GetVisualChild(int index)
        {
            return visuals[index];
        }

        #endregion Children related

        #region Arrange

        protected override Size ArrangeOverride(Size finalSize)
        {
            // The canvas gets the whole adorner area, so thumb positions set on it are relative to
            // the adorned control.
            canvas.Arrange(new Rect(finalSize));
            return finalSize;
        }

        #endregion

        #region Unloaded related

        private void NodeAdorner_Unloaded(object sender, RoutedEventArgs e)
        {
            if (thumbs != null)
            {
                foreach (var thumb in thumbs)
                {
                    thumb.DragStarted -= ResizeHandleBeginDrag;
                    thumb.DragDelta -= ResizeHandleDrag;
                    thumb.DragCompleted -= ResizeHandleEndDrag;
                }
            }

            if (rotateThumb != null)
            {
                rotateThumb.DragStarted -= RotateHandleBeginDrag;
                rotateThumb.DragDelta -= RotateHandleDrag;
                rotateThumb.DragCompleted -= RotateHandleEndDrag;
            }
        }

        #endregion

        #region Size and Rotation

        #region Size

        /// <summary>
        /// Starts a resize from the centre of the grabbed handle, not from the mouse, and marks the
        /// control as resizing, which TimerScrollOnTick checks. The pin adorner is hidden first.
        /// </summary>
        private void ResizeHandleBeginDrag(object sender, DragStartedEventArgs e)
        {
            if (ContentItem != null)
            {
                if (ContentItem.IsSelected && addFlow != null)
                {
                    if (addFlow.CanSizeItems)
                    {
                        addFlow.IsResizing = true;
                        if (addFlow.pinAdorner != null)
                        {
                            addFlow.HidePinAdorner();
                        }
                        var thumb = sender as Thumb;
                        Point point = HandleCenter(thumb);
                        BeginResize(addFlow, point);
                    }
                }
            }

            // The event is marked handled even when no resize starts, so the drag does not bubble
            // past the thumb.
            e.Handled = true;
        }

        private void ResizeHandleDrag(object sender, DragDeltaEventArgs e)
        {
            var thumb = sender as Thumb;
            // Stored before the checks, so a running timer tick resizes against the handle that is
            // being dragged.
            currentThumb = thumb;
            if (ContentItem != null)
            {
                if (ContentItem.IsSelected && addFlow != null)
                {
                    if (addFlow.CanSizeItems)
                    {
                        // The target is the handle centre moved by this step's change; for
                        // example, a centre of (100, 40) with a change of (+5, -3) gives (105,
                        // 37), which is then snapped if GridSnap is on.
                        var point = HandleCenter(thumb);
                        point.X += e.HorizontalChange;
                        point.Y += e.VerticalChange;

                        if (addFlow.GridSnap)
                        {
                            point = addFlow.SnapToGrid(point);
                        }

                        // When TryAutoScroll returns true, this step does no resize of its own;
                        // TimerScrollOnTick, which is handed over here, is the path that resizes
                        // with the scroll delta.
                        if (!addFlow.AutoScrollManager.TryAutoScroll(addFlow, this.TimerScrollOnTick))
                        {
                            ResizeTo(addFlow, point, (HandleIndex)thumbs.IndexOf(thumb));
                        }

                        // Keeps the snapped target even when no resize ran this step, because the
                        // timer tick builds on it.
                        mousePosition = point;
                    }
                }
            }

            e.Handled = true;
        }

        private void ResizeHandleEndDrag(object sender, DragCompletedEventArgs e)
        {
            if (ContentItem != null)
            {
                if (ContentItem.IsSelected && addFlow != null)
                {
                    if (addFlow.CanSizeItems)
                    {
                        EndResize(addFlow);
                        addFlow.IsResizing = false;
                    }
                }
            }

            e.Handled = true;
        }

        /// <summary>
        /// Resizes to the last drag target shifted by the current scroll delta; for example, (300,
        /// 200) with a delta of (10, 0) gives (310, 200). mousePosition is not updated here, so
        /// each tick adds its delta to the same base. Once IsResizing is false, the tick stops the
        /// auto-scroll instead.
        /// </summary>
        private void TimerScrollOnTick(object sender, EventArgs args)
        {
            if (addFlow.IsResizing)
            {
                Point delta = addFlow.AutoScrollManager.GetScrollDelta(addFlow, true);
                var point = new Point(mousePosition.X + delta.X, mousePosition.Y + delta.Y);
                ResizeTo(addFlow, point, (HandleIndex)thumbs.IndexOf(currentThumb));
            }
            else
            {
                addFlow.AutoScrollManager.Stop();
            }
        }

        #endregion

        #region Rotation

        /// <summary>
        /// Records the mouse in canvas coordinates before BeginRotate. Unlike the resize handlers,
        /// the rotate handlers do not set e.Handled.
        /// </summary>
        private void RotateHandleBeginDrag(object sender, DragStartedEventArgs e)
        {
            if (ContentItem != null)
            {
                if (ContentItem.IsSelected && addFlow != null)
                {
                    if (addFlow.CanRotateNode)
                    {
                        addFlow.IsRotating = true;
                        if (addFlow.pinAdorner != null)
                        {
                            addFlow.HidePinAdorner();
                        }
                        this.mousePosition = Mouse.GetPosition(canvas);
                        BeginRotate(addFlow);
                    }
                }
            }
        }

        private void RotateHandleDrag(object sender, DragDeltaEventArgs e)
        {
            if (ContentItem != null)
            {
                if (ContentItem.IsSelected && addFlow != null)
                {
                    if (addFlow.CanRotateNode)
                    {
                        // Rotation uses the absolute mouse position on the canvas, not the drag
                        // change that DragDelta reports.
                        var currentPosition = Mouse.GetPosition(canvas);
                        mousePosition = currentPosition;
                        RotateTo(addFlow, currentPosition);
                    }
                }
            }
        }


        private void RotateHandleEndDrag(object sender, DragCompletedEventArgs e)
        {
            if (ContentItem != null)
            {
                if (ContentItem.IsSelected && addFlow != null)
                {
                    if (addFlow.CanRotateNode)
                    {
                        addFlow.IsRotating = false;
                        EndRotate(addFlow);
                    }
                }
            }
        }

        #endregion

        #endregion
    }
}
