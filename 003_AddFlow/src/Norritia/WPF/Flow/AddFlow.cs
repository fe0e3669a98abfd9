/*
 * Provides a Canvas-based diagram surface that keeps nodes, links and captions in the Items list,
 * draws their visuals inside one DrawingVisual, and implements IScrollInfo itself, so a
 * ScrollViewer scrolls it by changing a scale-then-translate render transform. A left press is
 * sorted into a PressTarget from the hit item's kind, its selection state and the modifier keys.
 * That result changes the selection and then starts at most one follow-up: an item drag with mouse
 * capture, a pan, or an adorner box for drawing, selecting or zooming. The internal add and remove
 * methods keep Items, the container visual, endpoint link lists, undo tasks and the cancellable
 * before and after events in step. BeginUpdate and EndUpdate hold updateCount above zero so cached
 * bounds are not refreshed until the outermost EndUpdate. Grid, zoom and pin settings are
 * dependency properties whose callbacks rebuild the cached grid brush or push the zoom into the
 * transform.
 */
using System;
using System.Collections.Generic;
using System.Security;
using System.Linq;
using System.Text;
using System.IO;
using System.Windows;
using System.Windows.Media;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;

using System.Windows.Markup;
using System.ComponentModel.Design.Serialization;
using System.ComponentModel;
using System.Windows.Controls.Primitives;
using AddFlow.Internals;

namespace Norritia.WPF.Flow
{
    /// <summary>
    /// Types of pin shapes
    /// </summary>
    public enum PinShape
    {
        /// <summary>
        /// Circle shape
        /// </summary>
        Circle,
        /// <summary>
        /// Triangle shape
        /// </summary>
        Triangle,
        /// <summary>
        /// Rectangle shape
        /// </summary>
        Rectangle,
        /// <summary>
        /// Square shape
        /// </summary>
        Square
    }

    /// <summary>
    ///  Styles for displayed grid
    /// </summary>
    public enum GridStyle
    {
        /// <summary>
        ///  One pixel dots at the grid intersections
        /// </summary>
        Pixels,
        /// <summary>
        ///  Plain grid lines
        /// </summary>
        Lines,
        /// <summary>
        ///  Dotted grid lines
        /// </summary>
        DottedLines
    }

    /// <summary>
    ///  Type of mouse actions that are possible with selection rectangle
    /// </summary>
    public enum MouseSelection
    {
        /// <summary>
        ///  No action, must draw nodes
        /// </summary>
        Node,
        /// <summary>
        ///  No action, must draw captions
        /// </summary>
        Caption,
        /// <summary>
        ///  Select items
        /// </summary>
        Select,
        /// <summary>
        ///  Pan content
        /// </summary>
        Pan,
        /// <summary>
        ///  Zoom content
        /// </summary>
        Zoom
    }

    /// <summary>
    /// Class inheriting from the Canvas class for manipulating a part of flow.
    /// </summary>
    [LicenseProvider(typeof(AddFlowLicenseProvider))]
    public partial class AddFlow : Canvas, IScrollInfo
    {
        #region fields
        /// <summary>
        /// TaskManager.TaskCount captured by ResetChangedFlag. IsChanged is true while the current
        /// count is above it, so with a saved count of 5 and a TaskCount of 7 the diagram reports
        /// changes.
        /// </summary>
        private int savedTaskCount;
        /// <summary>
        /// Nesting depth of BeginUpdate calls. While it is nonzero, RefreshGraphBounds and
        /// ExpandGraphBounds return without touching GraphRect.
        /// </summary>
        private int updateCount;
        /// <summary>
        /// Timestamp in milliseconds of the previous left-button release. HandleMouseUp compares
        /// the next release against it and starts in-place editing only when more than 1000 ms have
        /// passed.
        /// </summary>
        private int lastMouseUpTime;
        /// <summary>
        /// License object returned by LicenseManager.Validate. ReleaseLicense disposes it and sets
        /// it back to null when the control unloads.
        /// </summary>
        private License license;
        /// <summary>
        /// Result of the last ValidateLicense call. When it is false at Loaded, a HintAdorner is
        /// put over the control.
        /// </summary>
        private bool isLicensed;
        /// <summary>
        /// Set by the constructor so that the first Loaded skips a second validation. Loaded clears
        /// it, so every later Loaded, which follows an Unloaded that released the license,
        /// validates again.
        /// </summary>
        private bool licenseValidatedInConstructor;
        /// <summary>
        /// Keeps AddFlow_Loaded from adding a second HintAdorner when the control is loaded more
        /// than once.
        /// </summary>
        private bool hintAdornerAdded;
        /// <summary>
        /// True only while AddDrawnItem runs its callback. It makes the add methods raise their
        /// creating and created events even when IsInteractiveEventsOnly is set.
        /// </summary>
        internal bool forceEvents;
        /// <summary>
        /// True from a left press until a drag moves past moveStartDistance. While it is true, a
        /// release counts as a click, so in-place editing may start and the move is not ended.
        /// </summary>
        private bool isClickPending;
        /// <summary>
        /// Set by HandleMouseDown only when the press should move a node, caption or selected link.
        /// HandleMouseMove and the auto-scroll tick move items only while it is true.
        /// </summary>
        private bool isDraggingItems;
        /// <summary>
        /// Press position in control coordinates, not snapped. HandleMouseMove measures the drag
        /// threshold from it.
        /// </summary>
        private Point mouseDownPoint;
        /// <summary>
        /// Press position, snapped to the grid when GridSnap is on. TimerScrollOnTick adds the
        /// scroll delta to it to get the point items are moved to.
        /// </summary>
        internal Point snappedMousePoint;
        /// <summary>
        /// Pointer position relative to the ScrollOwner, refreshed on every press and move. Panning
        /// uses it because positions relative to this control change as the translate transform
        /// moves the content.
        /// </summary>
        internal Point scrollOwnerMousePoint;
        /// <summary>
        /// Tile brush built by RebuildGridBrush. DrawGrid paints it over the whole render size.
        /// </summary>
        private Brush gridBrush;
        /// <summary>
        /// How the last left press was classified. HandleMouseUp reads it to decide whether a click
        /// on an already selected node or caption starts in-place editing.
        /// </summary>
        private PressTarget pressTarget;
        /// <summary>
        /// Adorner that shows a node's pins. ShowPinAdorner stores the newest one here and
        /// HidePinAdorner removes that one from the layer.
        /// </summary>
        internal PinAdorner pinAdorner;
        /// <summary>
        /// Started by HandleMouseUp after a slow single click on a selected node or caption.
        /// Stopped by a double click, by a measure pass while editing, and when the edited item is
        /// removed.
        /// </summary>
        internal EditTimer inPlaceEditor;
        /// <summary>
        /// Node hit by the most recent press that was classified as a node press.
        /// </summary>
        private ContentItem pressedNode;
        /// <summary>
        /// Second transform of the render transform group. Its X and Y hold the negated horizontal
        /// and vertical scroll offsets.
        /// </summary>
        private TranslateTransform offsetTransform;
        /// <summary>
        /// First transform of the group, so content is scaled before it is translated.
        /// ZoomPropertyChanged sets ScaleX and ScaleY together from Zoom.
        /// </summary>
        private ScaleTransform zoomTransform;
        /// <summary>
        /// Available width from the last measure pass outside the row layout, used as the
        /// IScrollInfo viewport width in zoomed units.
        /// </summary>
        private double viewportWidth;
        private double viewportHeight;
        /// <summary>
        /// When true, Visual holds only the items whose bounds meet the viewport.
        /// UpdateVisibleItems rebuilds that set on each measure pass and on each scroll that has a
        /// ScrollOwner.
        /// </summary>
        private bool isVirtualizing;
        /// <summary>
        /// Delegate bound to RaiseShowItemTooltip, so whoever holds it raises the ShowItemTooltip
        /// routed event with the content to show.
        /// </summary>
        internal ToolTipContentProviderDelegate tooltipProvider;
        private ScrollViewer scrollOwner;
        private bool canHorizontallyScroll;
        private bool canVerticallyScroll;
        /// <summary>
        /// Distance per axis, in device-independent units, that the pointer must reach before a
        /// press on a movable item becomes a drag. A move of 5 in X and 7 in Y stays under 8 on
        /// both axes, so nothing moves.
        /// </summary>
        private double moveStartDistance = 8d;
        /// <summary>
        /// Marks link jumps as needing recomputation. MeasureOverride recomputes them for all links
        /// and clears the flag, but only when CanShowJumps is on and no move, resize, stretch or
        /// rotate is in progress.
        /// </summary>
        internal bool jumpsDirty = true;
        /// <summary>
        /// Computes the jump crossings for every link in one UpdateJumps call from MeasureOverride.
        /// </summary>
        internal LinkPathEditor linkJumpCalculator = new LinkPathEditor();
        /// <summary>
        /// Square hit areas, PinSize on each side and centered on each pin. ComputePinBounds fills
        /// the list for one node at a time and clears it first.
        /// </summary>
        internal List<Rect> pinBounds = new List<Rect>();
        #endregion

        #region dependency properties
        /// <summary>
        /// Attached property of type Item with a null default, so it can be set on elements other
        /// than this control.
        /// </summary>
        public static DependencyProperty ItemProperty;
        /// <summary>
        /// Interaction state flags. Mouse handling sets and clears them, and IsInteractionActive
        /// reads the moving, resizing, stretching and rotating ones.
        /// </summary>
        public static readonly DependencyProperty IsCreatingLinkProperty;
        public static readonly DependencyProperty IsCreatingNodeProperty;
        public static readonly DependencyProperty IsCreatingCaptionProperty;
        public static readonly DependencyProperty IsStretchingProperty;
        public static readonly DependencyProperty IsMovingProperty;
        public static readonly DependencyProperty IsResizingProperty;
        public static readonly DependencyProperty IsRotatingProperty;
        public static readonly DependencyProperty IsSelectingProperty;
        public static readonly DependencyProperty IsPanningProperty;
        public static readonly DependencyProperty IsZoomingProperty;
        public static readonly DependencyProperty IsInPlaceEditingProperty;
        public static readonly DependencyProperty IsMouseOverPinProperty;
        /// <summary>
        /// Styles for the resize, rotate and stretch handles and the selection and zoom boxes. They
        /// are registered with no metadata, so they default to null.
        /// </summary>
        public static readonly DependencyProperty ResizeHandleStyleProperty;
        public static readonly DependencyProperty RotateHandleStyleProperty;
        public static readonly DependencyProperty StretchHandleStyleProperty;
        public static readonly DependencyProperty SelectionBoxStyleProperty;
        public static readonly DependencyProperty ZoomingBoxStyleProperty;
        /// <summary>
        /// Grid display settings. GridSnap has no change callback and is read on each press. The
        /// other four rebuild the brush when they change.
        /// </summary>
        public static readonly DependencyProperty GridDrawProperty;
        public static readonly DependencyProperty GridSnapProperty;
        public static readonly DependencyProperty GridStyleProperty;
        public static readonly DependencyProperty GridColorProperty;
        public static readonly DependencyProperty GridSizeProperty;
        /// <summary>
        /// Pin appearance. PinSize also sets the side length of the hit squares built by
        /// ComputePinBounds.
        /// </summary>
        public static readonly DependencyProperty PinSizeProperty;
        public static readonly DependencyProperty PinStrokeProperty;
        public static readonly DependencyProperty PinFillProperty;
        public static readonly DependencyProperty PinShapeProperty;
        /// <summary>
        /// Scale factor pushed into zoomTransform by ZoomPropertyChanged. 1 means no scaling.
        /// </summary>
        public static readonly DependencyProperty ZoomProperty;

        /// <summary>
        /// Registers every dependency property and the tooltip routed event once per type, before
        /// any instance exists. Each registered name is the string LicenseText.GetString returns
        /// for the index passed to it.
        /// </summary>
        static AddFlow()
        {
            ItemProperty = DependencyProperty.RegisterAttached(LicenseText.GetString(63), typeof(Item), typeof(AddFlow), new PropertyMetadata(null));
            IsCreatingLinkProperty = DependencyProperty.Register(LicenseText.GetString(72), typeof(bool), typeof(AddFlow), new FrameworkPropertyMetadata(false));
            IsCreatingNodeProperty = DependencyProperty.Register(LicenseText.GetString(101), typeof(bool), typeof(AddFlow), new FrameworkPropertyMetadata(false));
            IsCreatingCaptionProperty = DependencyProperty.Register(LicenseText.GetString(130), typeof(bool), typeof(AddFlow), new FrameworkPropertyMetadata(false));
            IsStretchingProperty = DependencyProperty.Register(LicenseText.GetString(165), typeof(bool), typeof(AddFlow), new FrameworkPropertyMetadata(false));
            IsMovingProperty = DependencyProperty.Register(LicenseText.GetString(190), typeof(bool), typeof(AddFlow), new FrameworkPropertyMetadata(false));
            IsResizingProperty = DependencyProperty.Register(LicenseText.GetString(207), typeof(bool), typeof(AddFlow), new FrameworkPropertyMetadata(false));
            IsRotatingProperty = DependencyProperty.Register(LicenseText.GetString(228), typeof(bool), typeof(AddFlow), new FrameworkPropertyMetadata(false));
            IsSelectingProperty = DependencyProperty.Register(LicenseText.GetString(249), typeof(bool), typeof(AddFlow), new FrameworkPropertyMetadata(false));
            IsPanningProperty = DependencyProperty.Register(LicenseText.GetString(272), typeof(bool), typeof(AddFlow), new FrameworkPropertyMetadata(false));
            IsZoomingProperty = DependencyProperty.Register(LicenseText.GetString(291), typeof(bool), typeof(AddFlow), new FrameworkPropertyMetadata(false));
            IsInPlaceEditingProperty = DependencyProperty.Register(LicenseText.GetString(310), typeof(bool), typeof(AddFlow), new FrameworkPropertyMetadata(false));
            IsMouseOverPinProperty = DependencyProperty.Register(LicenseText.GetString(343), typeof(bool), typeof(AddFlow), new FrameworkPropertyMetadata(false));
            ResizeHandleStyleProperty = DependencyProperty.Register(LicenseText.GetString(372), typeof(Style), typeof(AddFlow), null);
            RotateHandleStyleProperty = DependencyProperty.Register(LicenseText.GetString(407), typeof(Style), typeof(AddFlow), null);
            StretchHandleStyleProperty = DependencyProperty.Register(LicenseText.GetString(442), typeof(Style), typeof(AddFlow), null);
            SelectionBoxStyleProperty = DependencyProperty.Register(LicenseText.GetString(479), typeof(Style), typeof(AddFlow), null);
            ZoomingBoxStyleProperty = DependencyProperty.Register(LicenseText.GetString(514), typeof(Style), typeof(AddFlow), null);
            // Draw, style, color and size share GridPropertyChanged, so changing any of them
            // rebuilds the cached grid brush for the current values of all four.
            GridDrawProperty = DependencyProperty.Register(LicenseText.GetString(545), typeof(bool), typeof(AddFlow), new FrameworkPropertyMetadata(false, new PropertyChangedCallback(GridPropertyChanged)));
            GridSnapProperty = DependencyProperty.Register(LicenseText.GetString(562), typeof(bool), typeof(AddFlow), new FrameworkPropertyMetadata(false));
            GridStyleProperty = DependencyProperty.Register(LicenseText.GetString(579), typeof(GridStyle), typeof(AddFlow), new FrameworkPropertyMetadata(Norritia.WPF.Flow.GridStyle.DottedLines, new PropertyChangedCallback(GridPropertyChanged)));
            GridColorProperty = DependencyProperty.Register(LicenseText.GetString(598), typeof(Color), typeof(AddFlow), new FrameworkPropertyMetadata(SystemColors.GrayTextColor, new PropertyChangedCallback(GridPropertyChanged)));
            // Default cell is 16 by 16 units. SnapToGrid and RebuildGridBrush both read this size.
            GridSizeProperty = DependencyProperty.Register(LicenseText.GetString(617), typeof(Size), typeof(AddFlow), new FrameworkPropertyMetadata(new Size(16d, 16d), new PropertyChangedCallback(GridPropertyChanged)));
            PinSizeProperty = DependencyProperty.Register(LicenseText.GetString(634), typeof(double), typeof(AddFlow), new PropertyMetadata(12d));
            PinStrokeProperty = DependencyProperty.Register(LicenseText.GetString(649), typeof(Brush), typeof(AddFlow), new PropertyMetadata(new SolidColorBrush(Colors.Black)));
            PinFillProperty = DependencyProperty.Register(LicenseText.GetString(668), typeof(Brush), typeof(AddFlow), new PropertyMetadata(new SolidColorBrush(Colors.White)));
            PinShapeProperty = DependencyProperty.Register(LicenseText.GetString(683), typeof(PinShape), typeof(AddFlow), new PropertyMetadata(Norritia.WPF.Flow.PinShape.Circle));
            // The change callback is what actually applies the zoom. Setting the property is the
            // only shown way zoomTransform is scaled.
            ZoomProperty = DependencyProperty.Register(LicenseText.GetString(700), typeof(double), typeof(AddFlow), new FrameworkPropertyMetadata(1d, new PropertyChangedCallback(ZoomPropertyChanged)));
            // Bubbling routed event, raised from this control by RaiseShowItemTooltip.
            ShowItemTooltipEvent = EventManager.RegisterRoutedEvent(LicenseText.GetString(709), RoutingStrategy.Bubble, typeof(ItemTooltipHandler), typeof(AddFlow));
            // Makes the default style key this type, so an implicit style for it is picked up.
            DefaultStyleKeyProperty.OverrideMetadata(typeof(AddFlow), new FrameworkPropertyMetadata(typeof(AddFlow)));
        }
        #endregion

        #region constructor and licensing
        /// <summary>
        /// Creates a new AddFlow control.
        /// </summary>
        public AddFlow()
        {
            // Validation runs before anything else. A failure cannot stop construction because
            // ValidateLicense catches the exception and only leaves isLicensed false.
            licenseValidatedInConstructor = true;
            ValidateLicense();
            // A non-null background makes empty areas of the canvas hit-testable, so presses on
            // blank space reach the mouse handlers. OnRender paints it first.
            this.Background = Brushes.White;
            Items = new List<Item>();
            SelectedItems = new List<Item>();
            // Model items hold the default property values for new nodes, links and captions. They
            // are created here but not added to Items.
            NodeModel = new Node();
            LinkModel = new Link();
            CaptionModel = new Caption();
            // Hit testing is delegated to a HitTestContext built around this control.
            HitManager = new HitTestContext(this);
            this.TaskManager = new TaskManager();
            PanManager = new DragState();
            AutoScrollManager = new AutoScroller();
            inPlaceEditor = new EditTimer(this);
            tooltipProvider = new ToolTipContentProviderDelegate(RaiseShowItemTooltip);
            // One scroll line is 50 by 50 diagram units. The line and wheel methods multiply it by
            // the zoom.
            ScrollIncrement = new Size(50d, 50d);
            // Capabilities start enabled, and IsInteractiveEventsOnly is false, so adds and
            // removes made through the API raise their events too. CanFireError keeps its default
            // of false.
            IsInteractiveEventsOnly = false;
            CanMultiSelect = true;
            CanDrawNode = true;
            CanDrawCaption = true;
            CanDrawLink = true;
            CanChangeOrg = true;
            CanChangeDst = true;
            CanStretchLink = true;
            CanMultiLink = true;
            CanReflexLink = true;
            CanMoveItems = true;
            CanSizeItems = true;
            CanDragScroll = true;
            CanRotateNode = true;
            CanEditContentItem = true;
            CanSelectOnMouseMove = true;
            CanSendSelectionChangedEvent = true;
            CanShowJumps = true;
            // A plain press on the background starts drawing a new node by default.
            this.MouseSelection = Norritia.WPF.Flow.MouseSelection.Node;
            // Distances in diagram units: how close a dragged point must come before it is
            // removed, and the width of the clickable band around a link.
            RemovePointDistance = 6d;
            LinkSelectionAreaWidth = 6d;
            // Loaded validates the license again on later loads and builds the grid brush.
            // Unloaded releases the license.
            this.Loaded += new RoutedEventHandler(AddFlow_Loaded);
            this.Unloaded += new RoutedEventHandler(AddFlow_Unloaded);
            // One DrawingVisual holds every item visual. The VisualChildrenCount and
            // GetVisualChild overrides make it visual child 0, ahead of the Canvas children.
            Visual = new DrawingVisual();
            this.AddVisualChild(Visual);
            // Scale comes before translation, so offsets are in zoomed units. At Zoom 2, a
            // HorizontalOffset of 100 puts diagram x 50 at the left edge: 50 × 2 − 100 = 0.
            TransformGroup transformGroup = new TransformGroup();
            zoomTransform = new ScaleTransform();
            offsetTransform = new TranslateTransform();
            transformGroup.Children.Add(zoomTransform);
            transformGroup.Children.Add(offsetTransform);
            this.RenderTransform = transformGroup;
        }

        /// <summary>
        /// Sets isLicensed from LicenseManager.Validate. If that throws, it falls back to checking
        /// the static LicenseKey with LicenseValidator, and a null key gives false.
        /// </summary>
        private void ValidateLicense()
        {
            try
            {
                license = LicenseManager.Validate(typeof(AddFlow), this);
                isLicensed = true;
                // A successful validation also stores the license key in the static LicenseKey,
                // which every instance shares.
                LicenseKey = license.LicenseKey;
            }
            catch
            {
                isLicensed = LicenseKey != null ? LicenseValidator.IsValid(LicenseKey) : false;
            }
        }

        /// <summary>
        /// Disposes the license and resets isLicensed. If no license object was obtained, it does
        /// nothing and isLicensed keeps the value from the fallback check.
        /// </summary>
        private void ReleaseLicense()
        {
            if (license != null)
            {
                license.Dispose();
                license = null;
                isLicensed = false;
            }
        }
        #endregion

        #region events and delegates

        /// <summary>
        /// Handler type for the internal ShowItemTooltip routed event.
        /// </summary>
        internal delegate void ItemTooltipHandler(object sender, ItemTooltipEventArgs e);

        /// <summary>
        ///  Delegate for ExtentChanged event
        /// </summary>
        public delegate void ExtentChangedEventHandler(object sender, EventArgs e);
        /// <summary>
        ///  Delegate for SelectionChanged event
        /// </summary>
        public delegate void SelectionChangedEventHandler(object sender, SelectionChangedEventArgs e);
        /// <summary>
        ///  Delegate for NodeCreating event
        /// </summary>
        public delegate void NodeCreatingEventHandler(object sender, NodeCreatingEventArgs e);
        /// <summary>
        ///  Delegate for NodeCreated event
        /// </summary>
        public delegate void NodeCreatedEventHandler(object sender, NodeCreatedEventArgs e);
        /// <summary>
        ///  Delegate for NodeDeleting event
        /// </summary>
        public delegate void NodeDeletingEventHandler(object sender, NodeDeletingEventArgs e);
        /// <summary>
        ///  Delegate for NodeDeleted event
        /// </summary>
        public delegate void NodeDeletedEventHandler(object sender, NodeDeletedEventArgs e);
        /// <summary>
        ///  Delegate for CaptionCreating event
        /// </summary>
        public delegate void CaptionCreatingEventHandler(object sender, CaptionCreatingEventArgs e);
        /// <summary>
        ///  Delegate for CaptionCreated event
        /// </summary>
        public delegate void CaptionCreatedEventHandler(object sender, CaptionCreatedEventArgs e);
        /// <summary>
        ///  Delegate for CaptionDeleting event
        /// </summary>
        public delegate void CaptionDeletingEventHandler(object sender, CaptionDeletingEventArgs e);
        /// <summary>
        ///  Delegate for CaptionDeleted event
        /// </summary>
        public delegate void CaptionDeletedEventHandler(object sender, CaptionDeletedEventArgs e);
        /// <summary>
        ///  Delegate for LinkCreating event
        /// </summary>
        public delegate void LinkCreatingEventHandler(object sender, LinkCreatingEventArgs e);
        /// <summary>
        ///  Delegate for LinkCreated event
        /// </summary>
        public delegate void LinkCreatedEventHandler(object sender, LinkCreatedEventArgs e); 
        /// <summary>
        ///  Delegate for LinkDeleting event
        /// </summary>
        public delegate void LinkDeletingEventHandler(object sender, LinkDeletingEventArgs e);
        /// <summary>
        ///  Delegate for LinkDeleted event
        /// </summary>
        public delegate void LinkDeletedEventHandler(object sender, LinkDeletedEventArgs e);
        /// <summary>
        ///  Delegate for DstChanged event
        /// </summary>
        public delegate void DstChangedEventHandler(object sender, EventArgs e);
        /// <summary>
        ///  Delegate for OrgChanged event
        /// </summary>
        public delegate void OrgChangedEventHandler(object sender, EventArgs e);
        /// <summary>
        ///  Delegate for DstChanging event
        /// </summary>
        public delegate void DstChangingEventHandler(object sender, EventArgs e); 
        /// <summary>
        ///  Delegate for OrgChanging event 
        /// </summary>
        public delegate void OrgChangingEventHandler(object sender, EventArgs e);
        /// <summary>
        ///  Delegate for SelectedItemsLayouting event
        /// </summary>
        public delegate void SelectedItemsLayoutingEventHandler(object sender, SelectedItemsLayoutingEventArgs e);
        /// <summary>
        ///  Delegate for SelectedItemsRotating event
        /// </summary>
        public delegate void SelectedItemsRotatingEventHandler(object sender, SelectedItemsRotatingEventArgs e);
        /// <summary>
        ///  Delegate for SelectedLinkStretching event
        /// </summary>
        public delegate void SelectedLinkStretchingEventHandler(object sender, SelectedLinkStretchingEventArgs e);
        /// <summary>
        ///  Delegate for Error event
        /// </summary>
        public delegate void ErrorEventHandler(object sender, ErrorEventArgs e);
        /// <summary>
        ///  Delegate for BeforeEdit event
        /// </summary>
        public delegate void BeforeEditEventHandler(object sender, BeforeEditEventArgs e);
        /// <summary>
        ///  Delegate for AfterEdit event
        /// </summary>
        public delegate void AfterEditEventHandler(object sender, AfterEditEventArgs e);
        /// <summary>
        ///  Delegate for CancelEdit event
        /// </summary>
        public delegate void CancelEditEventHandler(object sender, CancelEditEventArgs e);


        /// <summary>
        /// Registered in the static constructor with bubble routing.
        /// </summary>
        private static readonly RoutedEvent ShowItemTooltipEvent;

        /// <summary>
        /// AddFlow.ShowItemTooltip is a routed event 
        /// that is raised whenever content of ContentItem or Item should be displayed as tooltip.
        /// </summary>
        internal event ItemTooltipHandler ShowItemTooltip
        {
            // Handlers are stored through UIElement.AddHandler, not in a delegate field, so the
            // event routes upward from this control to its ancestors.
            add { AddHandler(ShowItemTooltipEvent, value); }
            remove { RemoveHandler(ShowItemTooltipEvent, value); }
        }

        /// <summary>
        /// Wraps the content in ItemTooltipEventArgs tied to the routed event and raises it from
        /// this control.
        /// </summary>
        private void RaiseShowItemTooltip(object content)
        {
            ItemTooltipEventArgs e = new ItemTooltipEventArgs(ShowItemTooltipEvent, content);
            RaiseEvent(e);
        }

        /// <summary>
        ///  Called when the Extent property changes
        /// </summary>
        public event ExtentChangedEventHandler ExtentChanged;
        /// <summary>
        ///  Called when the item selection changes
        /// </summary>
        public event SelectionChangedEventHandler SelectionChanged;
        /// <summary>
        ///  Event fired before node created
        /// </summary>
        public event NodeCreatingEventHandler NodeCreating;
        /// <summary>
        ///  Event fired when a new node is created
        /// </summary>
        public event NodeCreatedEventHandler NodeCreated;
        /// <summary>
        ///  Event fired before a node is removed
        /// </summary>
        public event NodeDeletingEventHandler NodeDeleting;
        /// <summary>
        ///  Event fired when a node has been deleted
        /// </summary>
        public event NodeDeletedEventHandler NodeDeleted;
        /// <summary>
        ///  Event fired before a caption created
        /// </summary>
        public event CaptionCreatingEventHandler CaptionCreating;
        /// <summary>
        ///  Event fired when a caption has been created
        /// </summary>
        public event CaptionCreatedEventHandler CaptionCreated;
        /// <summary>
        ///  Event fired before a caption is removed
        /// </summary>
        public event CaptionDeletingEventHandler CaptionDeleting;
        /// <summary>
        ///  Event fired when a caption has been deleted
        /// </summary>
        public event CaptionDeletedEventHandler CaptionDeleted; 
        /// <summary>
        ///  Event fired before a link is created
        /// </summary>
        public event LinkCreatingEventHandler LinkCreating;
        /// <summary>
        ///  Event fired when a link has been created
        /// </summary>
        public event LinkCreatedEventHandler LinkCreated;
        /// <summary>
        ///  Event fired before a link is removed
        /// </summary>
        public event LinkDeletingEventHandler LinkDeleting;
        /// <summary>
        ///  Event fired when a link has been deleted
        /// </summary>
        public event LinkDeletedEventHandler LinkDeleted;
        /// <summary>
        ///  Event fired when one of the link destinations has been changed
        /// </summary>
        public event DstChangedEventHandler DstChanged;
        /// <summary>
        ///  Event fired when one of the link origins has been changed
        /// </summary>
        public event OrgChangedEventHandler OrgChanged;
        /// <summary>
        ///  Event fired before one of the link destinations is changed
        /// </summary>
        public event DstChangingEventHandler DstChanging;
        /// <summary>
        ///  Event fired before one of the link origins is changed
        /// </summary>
        public event OrgChangingEventHandler OrgChanging;
        /// <summary>
        ///  Event fired before selected items are layouted
        /// </summary>
        public event SelectedItemsLayoutingEventHandler SelectedItemsLayouting;
        /// <summary>
        ///  Event fired before selected item rotating
        /// </summary>
        public event SelectedItemsRotatingEventHandler SelectedItemsRotating;
        /// <summary>
        ///  Event fired before selected item stretching
        /// </summary>
        public event SelectedLinkStretchingEventHandler SelectedLinkStretching;
        /// <summary>
        ///  Event fired when an error occurs during item manipulation
        /// </summary>
        public event ErrorEventHandler Error;
        /// <summary>
        ///  Event fired before inplace editing
        /// </summary>
        public event BeforeEditEventHandler BeforeEdit;
        /// <summary>
        ///  Event fired after inplace editing
        /// </summary>
        public event AfterEditEventHandler AfterEdit;
        /// <summary>
        ///  Event fired when inplace editing is cancelled
        /// </summary>
        public event CancelEditEventHandler CancelEdit;
        #endregion
        #region events protected methods
        /// <summary>
        /// Raises the ExtentChanged event.
        /// </summary>
        /// <param name="e">Event data.</param>
        protected virtual void OnExtentChanged(EventArgs e)
        {
            // Every On method here follows this pattern: invoke the event only if it has
            // subscribers, so nothing happens when there are none. Derived classes can override
            // these methods to intercept the events.
            if (ExtentChanged != null)
            {
                ExtentChanged(this, e);
            }
        }

        /// <summary>
        /// RefreshGraphBounds and ExpandGraphBounds call this only after GraphRect has actually
        /// changed.
        /// </summary>
        internal void RaiseExtentChanged()
        {
            OnExtentChanged(EventArgs.Empty);
        }
        /// <summary>
        /// Raises the SelectionChanged event.
        /// </summary>
        /// <param name="e">Event data.</param>
        protected virtual void OnSelectionChanged(SelectionChangedEventArgs e)
        {
            if (SelectionChanged != null)
            {
                SelectionChanged(this, e);
            }
        }

        /// <summary>
        /// Wraps the item whose selection changed in SelectionChangedEventArgs.
        /// </summary>
        internal void RaiseSelectionChanged(Item item)
        {
            OnSelectionChanged(new SelectionChangedEventArgs(item));
        }
        /// <summary>
        /// Raises the NodeCreating event.
        /// </summary>
        /// <param name="e">Event data.</param>
        protected virtual void OnNodeCreating(NodeCreatingEventArgs e)
        {
            if (NodeCreating != null)
            {
                NodeCreating(this, e);
            }
        }
        /// <summary>
        /// Raises the NodeCreated event.
        /// </summary>
        /// <param name="e">Event data.</param>
        protected virtual void OnNodeCreated(NodeCreatedEventArgs e)
        {
            if (NodeCreated != null)
            {
                NodeCreated(this, e);
            }
        }

        /// <summary>
        /// Called by AddNodeInternal after the node is in Items, rendered when not virtualizing,
        /// and recorded as an undo task.
        /// </summary>
        internal void RaiseNodeCreated(Node node)
        {
            OnNodeCreated(new NodeCreatedEventArgs(node));
        }
        /// <summary>
        /// Raises the NodeDeleting event.
        /// </summary>
        /// <param name="e">Event data.</param>
        protected virtual void OnNodeDeleting(NodeDeletingEventArgs e)
        {
            if (NodeDeleting != null)
            {
                NodeDeleting(this, e);
            }
        }
        /// <summary>
        /// Raises the NodeDeleted event.
        /// </summary>
        /// <param name="e">Event data.</param>
        protected virtual void OnNodeDeleted(NodeDeletedEventArgs e)
        {
            if (NodeDeleted != null)
            {
                NodeDeleted(this, e);
            }
        }

        /// <summary>
        /// Called by RemoveNodeInternal after the node and its links have left the diagram and its
        /// AddFlow reference has been cleared.
        /// </summary>
        internal void RaiseNodeDeleted(Node node)
        {
            OnNodeDeleted(new NodeDeletedEventArgs(node));
        }
        /// <summary>
        /// Raises the CaptionCreating event.
        /// </summary>
        /// <param name="e">Event data.</param>
        protected virtual void OnCaptionCreating(CaptionCreatingEventArgs e)
        {
            if (CaptionCreating != null)
            {
                CaptionCreating(this, e);
            }
        }
        /// <summary>
        /// Raises the CaptionCreated event.
        /// </summary>
        /// <param name="e">Event data.</param>
        protected virtual void OnCaptionCreated(CaptionCreatedEventArgs e)
        {
            if (CaptionCreated != null)
            {
                CaptionCreated(this, e);
            }
        }

        internal void RaiseCaptionCreated(Caption caption)
        {
            OnCaptionCreated(new CaptionCreatedEventArgs(caption));
        }
        /// <summary>
        /// Raises the CaptionDeleting event.
        /// </summary>
        /// <param name="e">Event data.</param>
        protected virtual void OnCaptionDeleting(CaptionDeletingEventArgs e)
        {
            if (CaptionDeleting != null)
            {
                CaptionDeleting(this, e);
            }
        }
        /// <summary>
        /// Raises the CaptionDeleted event.
        /// </summary>
        /// <param name="e">Event data.</param>
        protected virtual void OnCaptionDeleted(CaptionDeletedEventArgs e)
        {
            if (CaptionDeleted != null)
            {
                CaptionDeleted(this, e);
            }
        }

        internal void RaiseCaptionDeleted(Caption caption)
        {
            OnCaptionDeleted(new CaptionDeletedEventArgs(caption));
        }
        /// <summary>
        /// Raises the LinkCreating event.
        /// </summary>
        /// <param name="e">Event data.</param>
        protected virtual void OnLinkCreating(LinkCreatingEventArgs e)
        {
            if (LinkCreating != null)
            {
                LinkCreating(this, e);
            }
        }
        /// <summary>
        /// Raises the LinkCreated event.
        /// </summary>
        /// <param name="e">Event data.</param>
        protected virtual void OnLinkCreated(LinkCreatedEventArgs e)
        {
            if (LinkCreated != null)
            {
                LinkCreated(this, e);
            }
        }

        internal void RaiseLinkCreated(Link link)
        {
            OnLinkCreated(new LinkCreatedEventArgs(link));
        }

        /// <summary>
        /// Handlers can cancel the removal of a link through e.Cancel.Cancel. RemoveLinkInternal
        /// checks it before changing anything.
        /// </summary>
        protected virtual void OnLinkDeleting(LinkDeletingEventArgs e)
        {
            if (LinkDeleting != null)
            {
                LinkDeleting(this, e);
            }
        }

        /// <summary>
        /// Raised after the link has left Items and both endpoint link lists.
        /// </summary>
        protected virtual void OnLinkDeleted(LinkDeletedEventArgs e)
        {
            if (LinkDeleted != null)
            {
                LinkDeleted(this, e);
            }
        }

        /// <summary>
        /// Called last in RemoveLinkInternal, after the undo action opened there has been closed.
        /// </summary>
        internal void RaiseLinkDeleted(Link link)
        {
            OnLinkDeleted(new LinkDeletedEventArgs(link));
        }

        /// <summary>
        /// Raises the DstChanged event
        /// </summary>
        /// <param name="e">Event data.</param>
        protected virtual void OnDstChanged(DstChangedEventArgs e)
        {
            if (DstChanged != null)
            {
                DstChanged(this, e);
            }
        }

        /// <summary>
        /// Wraps the link and the node in DstChangedEventArgs for the after-change event.
        /// </summary>
        internal void RaiseDstChanged(Link link, Node node)
        {
            OnDstChanged(new DstChangedEventArgs(link, node));
        }
        /// <summary>
        /// Raises the OrgChanged event.
        /// </summary>
        /// <param name="e">Event data.</param>
        protected virtual void OnOrgChanged(OrgChangedEventArgs e)
        {
            if (OrgChanged != null)
            {
                OrgChanged(this, e);
            }
        }

        internal void RaiseOrgChanged(Link link, Node node)
        {
            OnOrgChanged(new OrgChangedEventArgs(link, node));
        }
        /// <summary>
        /// Raises the DstChanging event
        /// </summary>
        /// <param name="e"></param>
        protected virtual void OnDstChanging(DstChangedEventArgs e)
        {
            if (DstChanging != null)
            {
                DstChanging(this, e);
            }
        }

        /// <summary>
        /// Returns true when a DstChanging handler cancelled, meaning the change must not happen.
        /// The before-change event uses the same DstChangedEventArgs type as the after-change one.
        /// </summary>
        internal bool ConfirmDstChange(Link link, Node node)
        {
            DstChangedEventArgs dstChangingEventArgs = new DstChangedEventArgs(link, node);
            OnDstChanging(dstChangingEventArgs);
            return dstChangingEventArgs.Cancel.Cancel;
        }
        /// <summary>
        /// Raises the OrgChanging event
        /// </summary>
        /// <param name="e"></param>
        protected virtual void OnOrgChanging(OrgChangedEventArgs e)
        {
            if (OrgChanging != null)
            {
                OrgChanging(this, e);
            }
        }

        /// <summary>
        /// Same contract as ConfirmDstChange for the origin: a true result means an OrgChanging
        /// handler cancelled.
        /// </summary>
        internal bool ConfirmOrgChange(Link link, Node node)
        {
            OrgChangedEventArgs orgChangingEventArgs = new OrgChangedEventArgs(link, node);
            OnOrgChanging(orgChangingEventArgs);
            return orgChangingEventArgs.Cancel.Cancel;
        }

        /// <summary>
        /// Raises the SelectedItemsLayouting event.
        /// </summary>
        /// <param name="e">Event data.</param>
        protected virtual void OnSelectedItemsLayouting(SelectedItemsLayoutingEventArgs e)
        {
            if (SelectedItemsLayouting != null)
            {
                SelectedItemsLayouting(this, e);
            }
        }

        /// <summary>
        /// A true result means a SelectedItemsLayouting handler cancelled the layout. The args
        /// carry no data besides the cancel flag.
        /// </summary>
        internal bool ConfirmSelectedItemsLayout()
        {
            SelectedItemsLayoutingEventArgs selectedItemsLayoutingEventArgs = new SelectedItemsLayoutingEventArgs();
            OnSelectedItemsLayouting(selectedItemsLayoutingEventArgs);
            return selectedItemsLayoutingEventArgs.Cancel.Cancel;
        }

        /// <summary>
        /// Raises the SelectedItemsRotating event.
        /// </summary>
        /// <param name="e">Event data.</param>
        protected virtual void OnSelectedItemsRotating(SelectedItemsRotatingEventArgs e)
        {
            if (SelectedItemsRotating != null)
            {
                SelectedItemsRotating(this, e);
            }
        }

        /// <summary>
        /// A true result means a SelectedItemsRotating handler cancelled the rotation.
        /// </summary>
        internal bool ConfirmSelectedItemsRotate()
        {
            SelectedItemsRotatingEventArgs selectedItemsRotatingEventArgs = new SelectedItemsRotatingEventArgs();
            OnSelectedItemsRotating(selectedItemsRotatingEventArgs);
            return selectedItemsRotatingEventArgs.Cancel.Cancel;
        }
        /// <summary>
        /// Raises the SelectedLinkStretching event.
        /// </summary>
        /// <param name="e">Event data.</param>
        protected virtual void OnSelectedLinkStretching(SelectedLinkStretchingEventArgs e)
        {
            if (SelectedLinkStretching != null)
            {
                SelectedLinkStretching(this, e);
            }
        }

        /// <summary>
        /// A true result means a SelectedLinkStretching handler cancelled stretching of the given
        /// link.
        /// </summary>
        internal bool ConfirmLinkStretch(Link link)
        {
            SelectedLinkStretchingEventArgs selectedLinkStretchingEventArgs = new SelectedLinkStretchingEventArgs(link);
            OnSelectedLinkStretching(selectedLinkStretchingEventArgs);
            return selectedLinkStretchingEventArgs.Cancel.Cancel;
        }
        /// <summary>
        /// Raises the Error event.
        /// </summary>
        /// <param name="e">Event data.</param>
        protected virtual void OnError(ErrorEventArgs e)
        {
            if (Error != null)
            {
                Error(this, e);
            }
        }

        /// <summary>
        /// Raises Error without checking any flag. The link validators check CanFireError before
        /// calling it.
        /// </summary>
        internal void RaiseError(ErrorEventType errorEventType)
        {
            OnError(new ErrorEventArgs(errorEventType));
        }
        /// <summary>
        /// Raises the BeforeEdit event.
        /// </summary>
        /// <param name="e">Event data.</param>
        protected virtual void OnBeforeEdit(BeforeEditEventArgs e)
        {
            if (BeforeEdit != null)
            {
                BeforeEdit(this, e);
            }
        }

        /// <summary>
        /// A true result means a BeforeEdit handler cancelled in-place editing of the item.
        /// </summary>
        internal bool ConfirmBeforeEdit(ContentItem item)
        {
            BeforeEditEventArgs beforeEditEventArgs = new BeforeEditEventArgs(item);
            OnBeforeEdit(beforeEditEventArgs);
            return beforeEditEventArgs.Cancel.Cancel;
        }
        /// <summary>
        /// Raises the AfterEdit event.
        /// </summary>
        /// <param name="e">Event data.</param>
        protected virtual void OnAfterEdit(AfterEditEventArgs e)
        {
            if (AfterEdit != null)
            {
                AfterEdit(this, e);
            }
        }

        /// <summary>
        /// Raises the AfterEdit event.
        /// </summary>
        /// <param name="text"></param>
        /// <param name="item"></param>
        internal AfterEditEventArgs RaiseAfterEdit(string text, ContentItem item)
        {
            // The args are returned so the caller can read them after the handlers have run.
            AfterEditEventArgs afterEditEventArgs = new AfterEditEventArgs(text, item);
            OnAfterEdit(afterEditEventArgs);
            return afterEditEventArgs;
        }
        /// <summary>
        /// Raises the CancelEdit event.
        /// </summary>
        /// <param name="e">Event data.</param>
        protected virtual void OnCancelEdit(CancelEditEventArgs e)
        {
            if (CancelEdit != null)
            {
                CancelEdit(this, e);
            }
        }
        /// <summary>
        /// Raises the CancelEdit event.
        /// </summary>
        /// <param name="text"></param>
        /// <param name="item"></param>
        internal void RaiseCancelEdit(string text, ContentItem item)
        {
            // Wraps the text and item in CancelEditEventArgs. Unlike the before-events, no cancel
            // result is read back.
            OnCancelEdit(new CancelEditEventArgs(text, item));
        }
        #endregion
        #region methods
        /// <summary>
        /// Selects all of the items in the control.
        /// </summary>
        public void SelectAll()
        {
            // Selects every selectable item. Unselectable items are skipped.
            SelectAllItems();
        }
        /// <summary>
        /// Clears the selection of items.
        /// </summary>
        public void UnselectAll()
        {
            ClearSelection();
        }
        /// <summary>
        /// Moves the selected items to beginning of the z order.
        /// </summary>
        public void SendToBack()
        {
            // Gives every selected item ZIndex 0 as one undoable step.
            SendSelectionToBack();
        }
        /// <summary>
        /// Moves the selected items that are in the top of the z order.
        /// </summary>
        public void BringToFront()
        {
            // Gives every selected item the highest ZIndex as one undoable step.
            BringSelectionToFront();
        }
        /// <summary>
        /// Moves the selected items to one position backwards in the z order.
        /// </summary>
        public void SendBackward()
        {
            SendSelectionBackward();
        }
        /// <summary>
        /// Moves the selected items to one position upwards in the z order.
        /// </summary>
        public void BringForward()
        {
            BringSelectionForward();
        }
        /// <summary>
        /// Add a Node to the AddFlow
        /// </summary>
        /// <param name="node">New node to add</param>
        public void AddNode(Node node)
        {
            // A null node is ignored. AddNodeInternal dereferences its argument and does no check
            // of its own.
            if (node == null)
            {
                return;
            }
            AddNodeInternal(node);
        }
        /// <summary>
        /// Add a Link to the AddFlow
        /// </summary>
        /// <param name="link">New link to add</param>
        public void AddLink(Link link)
        {
            if (link == null)
            {
                return;
            }
            // AddLinkInternal needs the link's Org and Dst set, because it adds the link to both
            // endpoints' link lists.
            AddLinkInternal(link);
        }
        /// <summary>
        /// Add a Caption to the AddFlow
        /// </summary>
        /// <param name="caption">New caption to add</param>
        public void AddCaption(Caption caption)
        {
            // No null check is needed here because AddCaptionInternal ignores null. It throws if
            // the caption already belongs to a control.
            AddCaptionInternal(caption);
        }
        /// <summary>
        /// Runs add, the add of an item the user has drawn, with forceEvents set: such an item
        /// raises the creation events even with IsInteractiveEventsOnly.
        /// </summary>
        internal void AddDrawnItem(System.Action add)
        {
            // The finally block resets the flag even if add throws, so a failed add cannot leave
            // later API adds raising events.
            forceEvents = true;
            try
            {
                add();
            }
            finally
            {
                forceEvents = false;
            }
        }
        /// <summary>
        /// Remove a Caption from the AddFlow
        /// </summary>
        /// <param name="caption">Caption to remove</param>
        public void RemoveCaption(Caption caption)
        {
            // The add methods only ever grow GraphRect, but removals recompute it from all
            // remaining items, so the extent can shrink.
            RemoveCaptionInternal(caption);
            RefreshGraphBounds();
        }
        /// <summary>
        /// Remove a Node from the AddFlow
        /// </summary>
        /// <param name="node">Node to remove</param>
        public void RemoveNode(Node node)
        {
            RemoveNodeInternal(node);
            RefreshGraphBounds();
        }
        /// <summary>
        /// Remove a Link from the AddFlow
        /// </summary>
        /// <param name="link">Link to remove</param>
        public void RemoveLink(Link link)
        {
            RemoveLinkInternal(link);
            RefreshGraphBounds();
        }
        /// <summary>
        /// Deletes the selected items.
        /// </summary>
        public void Delete()
        {
            // Deletes captions, then links, then nodes, as one undo action.
            DeleteSelection();
        }
        /// <summary>
        /// Remove all of items.
        /// </summary>
        public void Clear()
        {
            // Drops every item and the undo history at once, with no per-item delete events.
            ClearDiagram();
        }
        /// <summary>
        /// Return the item located at specified point 
        /// </summary>
        /// <param name="pt"></param>
        /// <param name="itemSet"></param>
        /// <returns>The topmost item at the specified location or null if there is no item at the location</returns>
        public Item GetItemAt(Point pt, ItemSet itemSet)
        {
            // HitTestContext does the search over the chosen item set and returns the topmost
            // match.
            return this.HitManager.HitTest(pt, itemSet);
        }
        /// <summary>
        /// Return the item located at specified point 
        /// </summary>
        /// <param name="pt"></param>
        /// <returns>The topmost item at the specified location or null if there is no item at the location</returns>
        public Item GetItemAt(Point pt)
        {
            // This overload searches selectable items only.
            return GetItemAt(pt, ItemSet.SelectableItems);
        }
        /// <summary>
        /// Increment the BeginUpdate count
        /// </summary>
        public void BeginUpdate()
        {
            // Must be paired with EndUpdate. Calls may nest, and only the outermost EndUpdate
            // refreshes.
            this.updateCount++;
        }
        /// <summary>
        /// Decrement the BeginUpdate count
        /// </summary>
        public void EndUpdate()
        {
            // When the count returns to zero, jumps are marked dirty if shown, GraphRect is
            // recomputed from all items, and a measure pass is requested to redraw. An unmatched
            // EndUpdate drives the count below zero, and bounds stay frozen until it is back at
            // zero.
            this.updateCount--;
            if (this.updateCount == 0)
            {
                if (this.CanShowJumps)
                {
                    this.jumpsDirty = true;
                }
                if (this.updateCount == 0)
                {
                    RefreshGraphBounds();
                    InvalidateMeasure();
                }
            }
        }
        /// <summary>
        /// Zoom to the specified rectangle
        /// </summary>
        /// <param name="zoomRectangle">The zoom rectangle</param>
        public void ZoomRectangle(Rect zoomRectangle)
        {
            // Fits the rectangle into the viewport and scrolls its top-left corner to the viewport
            // origin.
            ZoomToRect(zoomRectangle);
        }
        /// <summary>
        /// Reset the changed flag when it has been saved
        /// </summary>
        public void ResetChangedFlag()
        {
            // Makes the current task count the saved point, so IsChanged reads false until more
            // tasks are recorded.
            this.savedTaskCount = this.TaskManager.TaskCount;
        }
        /// <summary>
        /// Returns a Rect representing the bounds of the diagram
        /// </summary>
        /// <returns>the diagram bounds</returns>
        public Rect GetDiagramBounds()
        {
            // Scans all items on every call rather than returning the cached GraphRect, so it is
            // also correct while BeginUpdate holds the cache.
            return ComputeGraphBounds();
        }
        #endregion
        #region properties
        /// <summary>
        /// Key used to validate the license at run time.
        /// </summary>
        public static string LicenseKey { private get; set; }

        /// <summary>
        /// Every node, link and caption in the diagram. The internal add and remove methods update
        /// it together with the container visual and the endpoint link lists.
        /// </summary>
        public List<Item> Items { get; internal set; }

        /// <summary>
        /// Currently selected items. Operations that change selection while they work take a
        /// snapshot of it first.
        /// </summary>
        public List<Item> SelectedItems { get; internal set; }

        public Item HitItem
        {
            get
            {
                return HitManager.HitItem;
            }
        }

        /// <summary>
        /// Pin under the pointer, set by code outside these methods.
        /// </summary>
        public Pin HitPin { get; internal set; }

        /// <summary>
        /// Compares counts only. With a saved count of 3, a TaskCount of 4 reads as changed and 3
        /// does not.
        /// </summary>
        public bool IsChanged
        {
            get
            {
                return this.TaskManager.TaskCount > savedTaskCount;
            }
        }

        /// <summary>
        /// Size of GraphRect, the union of item bounds in diagram units before zoom.
        /// </summary>
        public Size Extent
        {
            get
            {
                return GraphRect.Size;
            }
        }

        /// <summary>
        /// Top-left of GraphRect. It is (0,0) or above and to the left of it, because
        /// ComputeGraphBounds starts from the zero rectangle.
        /// </summary>
        public Point Origin
        {
            get
            {
                return GraphRect.Location;
            }
        }

        /// <summary>
        /// Container for all item visuals. It stays visual child 0 of this control.
        /// </summary>
        public DrawingVisual Visual { get; internal set; }

        public bool IsCreatingLink
        {
            get { return (bool)GetValue(IsCreatingLinkProperty); }
            set { SetValue(IsCreatingLinkProperty, value); }
        }

        public bool IsCreatingNode
        {
            get { return (bool)GetValue(IsCreatingNodeProperty); }
            set { SetValue(IsCreatingNodeProperty, value); }
        }

        public bool IsCreatingCaption
        {
            get { return (bool)GetValue(IsCreatingCaptionProperty); }
            set { SetValue(IsCreatingCaptionProperty, value); }
        }

        public bool IsStretching
        {
            get { return (bool)GetValue(IsStretchingProperty); }
            set { SetValue(IsStretchingProperty, value); }
        }

        public bool IsMoving
        {
            get { return (bool)GetValue(IsMovingProperty); }
            set { SetValue(IsMovingProperty, value); }
        }

        public bool IsResizing
        {
            get { return (bool)GetValue(IsResizingProperty); }
            set { SetValue(IsResizingProperty, value); }
        }

        public bool IsRotating
        {
            get { return (bool)GetValue(IsRotatingProperty); }
            set { SetValue(IsRotatingProperty, value); }
        }

        public bool IsSelecting
        {
            get { return (bool)GetValue(IsSelectingProperty); }
            set { SetValue(IsSelectingProperty, value); }
        }

        public bool IsPanning
        {
            get { return (bool)GetValue(IsPanningProperty); }
            set { SetValue(IsPanningProperty, value); }
        }

        public bool IsZooming
        {
            get { return (bool)GetValue(IsZoomingProperty); }
            set { SetValue(IsZoomingProperty, value); }
        }

        public bool IsInPlaceEditing
        {
            get { return (bool)GetValue(IsInPlaceEditingProperty); }
            set { SetValue(IsInPlaceEditingProperty, value); }
        }

        public bool IsMouseOverPin
        {
            get { return (bool)GetValue(IsMouseOverPinProperty); }
            set { SetValue(IsMouseOverPinProperty, value); }
        }

        /// <summary>
        /// Undo recorder. Its IsRecording, StartAction, SubmitTask and EndAction calls group each
        /// change.
        /// </summary>
        public TaskManager TaskManager { get; internal set; }

        /// <summary>
        /// Line and wheel step in diagram units. At Zoom 2, a height of 50 moves the vertical
        /// offset by 100.
        /// </summary>
        public Size ScrollIncrement { get; set; }

        /// <summary>
        /// Content serialization makes the designer persist the model's properties, not a reference
        /// to it.
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
        [Description("Default properties for nodes")]
        [Category("Behavior")]
        public Node NodeModel { get; set; }

        [Category("Behavior")]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
        [Description("Default properties for captions")]
        public Caption CaptionModel { get; set; }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
        [Description("Default properties for links")]
        [Category("Behavior")]
        public Link LinkModel { get; set; }

        public Style ResizeHandleStyle
        {
            get { return (Style)GetValue(ResizeHandleStyleProperty); }
            set { SetValue(ResizeHandleStyleProperty, value); }
        }

        public Style RotateHandleStyle
        {
            get { return (Style)GetValue(RotateHandleStyleProperty); }
            set { SetValue(RotateHandleStyleProperty, value); }
        }

        public Style StretchHandleStyle
        {
            get { return (Style)GetValue(StretchHandleStyleProperty); }
            set { SetValue(StretchHandleStyleProperty, value); }
        }

        public Style SelectionBoxStyle
        {
            get { return (Style)GetValue(SelectionBoxStyleProperty); }
            set { SetValue(SelectionBoxStyleProperty, value); }
        }

        public Style ZoomingBoxStyle
        {
            get { return (Style)GetValue(ZoomingBoxStyleProperty); }
            set { SetValue(ZoomingBoxStyleProperty, value); }
        }

        [DefaultValue(true)]
        [Category("Behavior")]
        [Description("Determines whether the user can edit the text of ContentItem objects.")]
        public bool CanEditContentItem { get; set; }

        [DefaultValue(true)]
        [Description("Determines whether scrolling is started when the user drags the mouse out of the client area.")]
        [Category("Behavior")]
        public bool CanDragScroll { get; set; }

        /// <summary>
        /// HandleMouseDown checks this before a press on a node, caption or selected link becomes a
        /// drag.
        /// </summary>
        [DefaultValue(true)]
        [Description("Determines whether interactive dragging of items is allowed or not.")]
        [Category("Behavior")]
        public bool CanMoveItems { get; set; }

        [DefaultValue(true)]
        [Category("Behavior")]
        [Description("Determines whether interactive resizing of items is allowed or not.")]
        public bool CanSizeItems { get; set; }

        /// <summary>
        /// Rotation is handled outside these methods. Here it is only set to true in the
        /// constructor.
        /// </summary>
        [DefaultValue(true)]
        [Category("Behavior")]
        [Description("Determines whether interactive dragging of nodes is allowed or not.")]
        public bool CanRotateNode { get; set; }

        [DefaultValue(true)]
        [Category("Behavior")]
        [Description("Determines whether interactive stretching of links is allowed or not.")]
        public bool CanStretchLink { get; set; }

        /// <summary>
        /// When false, ValidateIncomingLink and ValidateOutgoingLink reject a second link from the
        /// same origin to the same destination.
        /// </summary>
        [DefaultValue(true)]
        [Description("Determines whether you can define several links between two nodes.")]
        [Category("Behavior")]
        public bool CanMultiLink { get; set; }

        /// <summary>
        /// When false, the validators reject a link whose origin and destination would be the same
        /// node.
        /// </summary>
        [Category("Behavior")]
        [DefaultValue(true)]
        [Description("Determines whether interactive creation of reflexive links is allowed or not.")]
        public bool CanReflexLink { get; set; }

        /// <summary>
        /// Takes effect only for a plain press on the background while MouseSelection is Node.
        /// </summary>
        [DefaultValue(true)]
        [Description("Determines whether interactive creation of nodes is allowed or not.")]
        [Category("Behavior")]
        public bool CanDrawNode { get; set; }

        /// <summary>
        /// Takes effect only for a plain press on the background while MouseSelection is Caption.
        /// </summary>
        [Category("Behavior")]
        [Description("Determines whether interactive creation of captions is allowed or not.")]
        [DefaultValue(true)]
        public bool CanDrawCaption { get; set; }

        [Category("Behavior")]
        [Description("Determines whether interactive creation of links is allowed or not.")]
        [DefaultValue(true)]
        public bool CanDrawLink { get; set; }

        [Description("Determines whether the user can interactively change the origin of a link.")]
        [Category("Behavior")]
        [DefaultValue(true)]
        public bool CanChangeOrg { get; set; }

        [Category("Behavior")]
        [Description("Determines whether the user can interactively change the destination of a link")]
        [DefaultValue(true)]
        public bool CanChangeDst { get; set; }

        /// <summary>
        /// When false, Ctrl and Shift presses behave like plain presses and never toggle selection.
        /// </summary>
        [Description("Determines whether multiselection is allowed or not.")]
        [Category("Behavior")]
        [DefaultValue(true)]
        public bool CanMultiSelect { get; set; }

        /// <summary>
        /// Gates the Error event in the link validators. It defaults to false, so rejected links
        /// are silent unless it is enabled.
        /// </summary>
        [Description("Determines if the error event is fired or not")]
        [DefaultValue(false)]
        [Category("Behavior")]
        public bool CanFireError { get; set; }

        [Category("Behavior")]
        [Description("Determines whether the SelectionChanged event is fired or not.")]
        [DefaultValue(true)]
        public bool CanSendSelectionChangedEvent { get; set; }

        /// <summary>
        /// Gates both jump recomputation in MeasureOverride and the dirty marking in EndUpdate.
        /// </summary>
        [Category("Behavior")]
        [DefaultValue(true)]
        [Description("Determines whether jumps are displayed at the intersection of links.")]
        public bool CanShowJumps { get; set; }

        [Category("Behavior")]
        [DefaultValue(true)]
        [Description("Indicates whether the selection of items with the mouse is made only when the MouseUp event is fired or at each MouseMove event.")]
        public bool CanSelectOnMouseMove { get; set; }

        /// <summary>
        /// Switches mouse hit testing from SelectableItems to Items. An unselectable hit still
        /// counts as background, because HandleMouseDown also requires IsSelectable.
        /// </summary>
        [Category("Behavior")]
        [DefaultValue(false)]
        [Description("Determines whether unselectable items are ignored in hit testing")]
        public bool IsUnselectableItemHitable { get; set; }

        [Description("Determines whether virtualization mode is set or not.")]
        [DefaultValue(true)]
        [Category("Behavior")]
        public bool IsVirtualizing
        {
            get
            {
                return isVirtualizing;
            }
            set
            {
                // Setting the same value does nothing and avoids a full rebuild.
                if (isVirtualizing != value)
                {
                    isVirtualizing = value;
                    if (!isVirtualizing)
                    {
                        // display all items again
                        VisualCollection visuals = Visual.Children;
                        // Cleared first so visuals already in the container are not added a second
                        // time.
                        visuals.Clear();
                        foreach (Item item in Items)
                        {
                            item.Render();
                            visuals.Add(item.Visual);
                        }
                    }
                    // Remeasuring recomputes the visible set or renders items flagged NeedsRender.
                    InvalidateMeasure();
                }
            }
        }

        [DefaultValue(true)]
        [Description("Determines whether events can occur only with interactive actions.")]
        [Category("Behavior")]
        public bool IsInteractiveEventsOnly { get; set; }

        [Category("Behavior")]
        [DefaultValue(Norritia.WPF.Flow.MouseSelection.Node)]
        [Description("Returns/sets the selection rectangle action (select items, zoom,...).")]
        public MouseSelection MouseSelection { get; set; }

        [DefaultValue(6d)]
        [Description("Returns/sets a value that determines the width of the area where the user has to click to select a link.")]
        [Category("Behavior")]
        public double LinkSelectionAreaWidth { get; set; }

        [Description("Returns/sets a value that determines if the user can remove a link point by dragging the handle to a position where it has a very obtuse angle to its surrounding link points.")]
        [DefaultValue(6d)]
        [Category("Behavior")]
        public double RemovePointDistance { get; set; }

        public bool GridDraw
        {
            get { return (bool)GetValue(GridDrawProperty); }
            set { SetValue(GridDrawProperty, value); }
        }

        /// <summary>
        /// Shared callback for the grid properties. It rebuilds the brush from the current values
        /// of all four, not just the one that changed.
        /// </summary>
        private static void GridPropertyChanged(DependencyObject obj, DependencyPropertyChangedEventArgs args)
        {
            AddFlow addFlow = obj as AddFlow;
            if (addFlow != null)
            {
                addFlow.RebuildGridBrush();
            }
        }

        /// <summary>
        /// Only the press point is snapped here, into snappedMousePoint. Snapping during moves
        /// happens outside these methods.
        /// </summary>
        public bool GridSnap
        {
            get { return (bool)GetValue(GridSnapProperty); }
            set { SetValue(GridSnapProperty, value); }
        }

        public GridStyle GridStyle
        {
            get { return (GridStyle)GetValue(GridStyleProperty); }
            set { SetValue(GridStyleProperty, value); }
        }

        public Color GridColor
        {
            get { return (Color)GetValue(GridColorProperty); }
            set { SetValue(GridColorProperty, value); }
        }

        public Size GridSize
        {
            get { return (Size)GetValue(GridSizeProperty); }
            set { SetValue(GridSizeProperty, value); }
        }

        /// <summary>
        /// Side length of drawn pins and of the hit squares in pinBounds.
        /// </summary>
        public double PinSize
        {
            get { return (double)GetValue(PinSizeProperty); }
            set { SetValue(PinSizeProperty, value); }
        }

        public Brush PinStroke
        {
            get { return (Brush)GetValue(PinStrokeProperty); }
            set { SetValue(PinStrokeProperty, value); }
        }

        public Brush PinFill
        {
            get { return (Brush)GetValue(PinFillProperty); }
            set { SetValue(PinFillProperty, value); }
        }

        public PinShape PinShape
        {
            get { return (PinShape)GetValue(PinShapeProperty); }
            set { SetValue(PinShapeProperty, value); }
        }

        public double Zoom
        {
            get { return (double)GetValue(ZoomProperty); }
            set { SetValue(ZoomProperty, value); }
        }

        /// <summary>
        /// Applies the new zoom to both scales, then detaches and reattaches the adorner of each
        /// selected item so they are rebuilt at the new scale. Finally it remeasures so the extent
        /// and desired size follow.
        /// </summary>
        private static void ZoomPropertyChanged(DependencyObject obj, DependencyPropertyChangedEventArgs args)
        {
            AddFlow addFlow = obj as AddFlow;
            if (addFlow != null)
            {
                double zoom = (double)args.NewValue;
                addFlow.zoomTransform.ScaleX = zoom;
                addFlow.zoomTransform.ScaleY = zoom;
                // rebuild adorners of selected items at the new scale
                foreach (Item item in addFlow.SelectedItems)
                {
                    item.DetachAdorner(addFlow);
                    item.AttachAdorner(addFlow);
                }
                addFlow.InvalidateMeasure();
            }
        }

        internal HitTestContext HitManager { get; set; }

        internal Rect GraphRect { get; set; }

        internal DragState PanManager { get; set; }

        internal AutoScroller AutoScrollManager { get; set; }

        /// <summary>
        /// Reads the live keyboard state at call time, not the state recorded with the mouse event.
        /// </summary>
        internal static bool IsControlKeyDown
        {
            get
            {
                return (Keyboard.Modifiers & ModifierKeys.Control) == ModifierKeys.Control;
            }
        }

        /// <summary>
        /// Also read at press time. Together with Ctrl, it makes a press a multiselect toggle.
        /// </summary>
        internal static bool IsShiftKeyDown
        {
            get
            {
                return (Keyboard.Modifiers & ModifierKeys.Shift) == ModifierKeys.Shift;
            }
        }

        /// <summary>
        /// IScrollInfo.ScrollOwner, the <see cref="System.Windows.Controls.ScrollViewer"/> that owns the control.
        /// </summary>
        public ScrollViewer ScrollOwner
        {
            // Set by the ScrollViewer that hosts this control. When it is null, scrolling still
            // moves the transform but skips the scroll info and visible-item updates.
            get
            {
                return this.scrollOwner;
            }
            set
            {
                this.scrollOwner = value;
            }
        }
        /// <summary>
        /// IScrollInfo.CanHorizontallyScroll, not used
        /// </summary>
        public bool CanHorizontallyScroll
        {
            get
            {
                return this.canHorizontallyScroll;
            }
            set
            {
                this.canHorizontallyScroll = value;
            }
        }
        /// <summary>
        /// IScrollInfo.CanVerticallyScroll, not used
        /// </summary>
        public bool CanVerticallyScroll
        {
            get
            {
                return this.canVerticallyScroll;
            }
            set
            {
                this.canVerticallyScroll = value;
            }
        }
        /// <summary>
        /// IScrollInfo.ExtentWidth, width of all elements to be scrolled
        /// </summary>
        public double ExtentWidth
        {
            get
            {
                // Adds one viewport width so the right end of the diagram can scroll to the left
                // edge. A 1000-wide diagram at Zoom 1.5 in a 600 viewport gives 1000 × 1.5 + 600 =
                // 2100, so the largest offset is 1500.
                return Extent.Width * zoomTransform.ScaleX + ViewportWidth;
            }
        }
        /// <summary>
        /// IScrollInfo.ExtentHeight, height of all elements to be scrolled
        /// </summary>
        public double ExtentHeight
        {
            get
            {
                // Same rule vertically: zoomed diagram height plus one viewport height.
                return Extent.Height * zoomTransform.ScaleY + ViewportHeight;
            }
        }
        /// <summary>
        /// IScrollInfo.HorizontalOffset, horizontal location of scrolling
        /// </summary>
        public double HorizontalOffset
        {
            get
            {
                // The offset is the negated translate value. The setters clamp it, so it stays
                // zero or positive.
                return -offsetTransform.X;
            }
        }
        /// <summary>
        /// IScrollInfo.VerticalOffset, vertical location of scrolling
        /// </summary>
        public double VerticalOffset
        {
            get
            {
                return -offsetTransform.Y;
            }
        }
        /// <summary>
        /// IScrollInfo.ViewportWidth, horizontal size of viewport onto scrolling elements;
        /// </summary>
        public double ViewportWidth
        {
            get
            {
                // Comes from the last measure pass, so it is still zero before the first layout.
                return viewportWidth;
            }
        }
        /// <summary>
        /// IScrollInfo.ViewportHeight, vertical size of viewport onto scrolling elements;
        /// </summary>
        public double ViewportHeight
        {
            get
            {
                return viewportHeight;
            }
        }
        /// <summary>
        /// IScrollInfo.LineDown;
        /// </summary>
        public void LineDown()
        {
            // Steps are ScrollIncrement times the zoom. ZoomPropertyChanged sets both scales to
            // the same value, so ScaleX and ScaleY give the same step.
            SetVerticalOffset(VerticalOffset + (ScrollIncrement.Height * zoomTransform.ScaleX));
        }
        /// <summary>
        /// IScrollInfo.LineLeft;
        /// </summary>
        public void LineLeft()
        {
            // Moves left by one zoomed increment. SetHorizontalOffset clamps the result at zero.
            SetHorizontalOffset(HorizontalOffset - (ScrollIncrement.Width * zoomTransform.ScaleX));
        }
        /// <summary>
        /// IScrollInfo.LineRight;
        /// </summary>
        public void LineRight()
        {
            SetHorizontalOffset(HorizontalOffset + (ScrollIncrement.Width * zoomTransform.ScaleX));
        }
        /// <summary>
        /// IScrollInfo.LineUp;
        /// </summary>
        public void LineUp()
        {
            SetVerticalOffset(VerticalOffset - (ScrollIncrement.Height * zoomTransform.ScaleY));
        }
        /// <summary>
        /// IScrollInfo.MouseWheelDown;
        /// </summary>
        public void MouseWheelDown()
        {
            SetVerticalOffset(VerticalOffset + (ScrollIncrement.Height * zoomTransform.ScaleY));
        }
        /// <summary>
        /// IScrollInfo.MouseWheelLeft;
        /// </summary>
        public void MouseWheelLeft()
        {
            SetHorizontalOffset(HorizontalOffset - (ScrollIncrement.Width * zoomTransform.ScaleX));
        }
        /// <summary>
        /// IScrollInfo.MouseWheelRight;
        /// </summary>
        public void MouseWheelRight()
        {
            SetHorizontalOffset(HorizontalOffset + (ScrollIncrement.Width * zoomTransform.ScaleX));
        }
        /// <summary>
        /// IScrollInfo.MouseWheelUp;
        /// </summary>
        public void MouseWheelUp()
        {
            SetVerticalOffset(VerticalOffset - (ScrollIncrement.Height * zoomTransform.ScaleX));
        }
        /// <summary>
        /// IScrollInfo.PageDown;
        /// </summary>
        public void PageDown()
        {
            // Pages move by one full viewport with no overlap.
            SetVerticalOffset(VerticalOffset + (ViewportHeight));
        }
        /// <summary>
        /// IScrollInfo.PageLeft;
        /// </summary>
        public void PageLeft()
        {
            SetHorizontalOffset(HorizontalOffset - ViewportWidth);
        }
        /// <summary>
        /// IScrollInfo.PageRight;
        /// </summary>
        public void PageRight()
        {
            SetHorizontalOffset(HorizontalOffset + ViewportWidth);
        }
        /// <summary>
        /// IScrollInfo.PageUp;
        /// </summary>
        public void PageUp()
        {
            SetVerticalOffset(VerticalOffset - ViewportHeight);
        }
        /// <summary>
        /// IScrollInfo.MakeVisible;
        /// </summary>
        public Rect MakeVisible(Visual visual, Rect rect)
        {
            // Returns the rectangle unchanged and scrolls nothing, so a request to bring a child
            // into view leaves the offsets as they are.
            return rect;
        }
        /// <summary>
        /// IScrollInfo.SetHorizontalOffset;
        /// </summary>
        /// <param name="offset"></param>
        public void SetHorizontalOffset(double offset)
        {
            // Clamps to the range 0 to ExtentWidth − ViewportWidth, which is the zoomed diagram
            // width. With a 1000-wide diagram at Zoom 1, a request of 1200 becomes 1000 and −20
            // becomes 0.
            double clamped = System.Math.Max(System.Math.Min(offset, ExtentWidth - ViewportWidth), 0.0);
            this.offsetTransform.X = -clamped;
            // Without a ScrollOwner, the transform still moves, but scroll bars are not told and
            // virtual mode does not refresh the visible set until the next measure pass.
            if (this.ScrollOwner != null)
            {
                this.ScrollOwner.InvalidateScrollInfo();
                if (IsVirtualizing)
                {
                    UpdateVisibleItems();
                }
            }
        }
        /// <summary>
        /// IScrollInfo.SetVerticalOffset;
        /// </summary>
        /// <param name="offset"></param>
        public void SetVerticalOffset(double offset)
        {
            // Same clamp as the horizontal setter, using the zoomed diagram height.
            double clamped = System.Math.Max(System.Math.Min(offset, ExtentHeight - ViewportHeight), 0.0);
            this.offsetTransform.Y = -clamped;
            if (this.ScrollOwner != null)
            {
                this.ScrollOwner.InvalidateScrollInfo();
                if (IsVirtualizing)
                {
                    UpdateVisibleItems();
                }
            }
        }
        #endregion
        #region private methods
        private void AddFlow_Loaded(object sender, RoutedEventArgs e)
        {
            // The first Loaded after construction only clears the flag. Later loads follow an
            // Unloaded that released the license, so they validate again.
            if (!licenseValidatedInConstructor)
            {
                ValidateLicense();
            }
            else
            {
                licenseValidatedInConstructor = false;
            }
            // The brush is built here so it reflects grid properties set before the control
            // loaded.
            RebuildGridBrush();
            if (!isLicensed && !hintAdornerAdded)
            {
                // There is no adorner layer until the control sits under one. If none is found,
                // hintAdornerAdded stays false and the next Loaded tries again.
                AdornerLayer adornerLayer = AdornerLayer.GetAdornerLayer(this);
                if (adornerLayer != null)
                {
                    adornerLayer.Add(new HintAdorner(this));
                    hintAdornerAdded = true;
                }
            }
        }
        private void AddFlow_Unloaded(object sender, RoutedEventArgs e)
        {
            // Releases the license. The next Loaded validates again because the constructor flag
            // has already been cleared.
            ReleaseLicense();
        }
        // further implementation of rendering and layout Virtual functions
        // draw container first, then the elements of Children
        protected override int VisualChildrenCount
        {
            get
            {
                // One extra visual for the item container, placed ahead of the Canvas children.
                return 1 + base.VisualChildrenCount;
            }
        }
        protected override Visual GetVisualChild(int index)
        {
            // Index 0 is the item container, so items are drawn beneath every child element. Other
            // indexes shift down by one into the Canvas children.
            return index == 0 ? Visual : base.GetVisualChild(index - 1);
        }

        protected override void OnMouseLeave(MouseEventArgs e)
        {
            base.OnMouseLeave(e);
            // Hides any item tooltip when the pointer leaves the control.
            ToolTipHelper.HideToolTip(null, null);
        }
        // Capturing Mouse Events
        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonDown(e);
            // Only presses whose source is this control are handled, so clicks that originate in
            // child elements do not start diagram actions.
            if (e.Source == this)
            {
                HandleMouseDown(e);
            }
        }
        // Capturing Mouse Events
        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);
            if (e.Source == this)
            {
                HandleMouseMove(e);
            }
        }
        // Mouse up terminaisons
        protected override void OnMouseLeftButtonUp(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonUp(e);
            if (e.Source == this)
            {
                HandleMouseUp(e);
            }
        }
        protected override void OnLostMouseCapture(MouseEventArgs e)
        {
            // Capture lost while the button is still down ends an item move that has passed the
            // click threshold, so the move is not left half-done. The base handler runs only in
            // this case.
            if (Mouse.LeftButton == MouseButtonState.Pressed)
            {
                base.OnLostMouseCapture(e);
                if (!(this.isClickPending))
                {
                    if (IsMoving)
                    {
                        ItemDragHelper.EndMove(this);
                    }
                }
            }
            // A redraw is requested whether or not the button is down.
            InvalidateVisual();
        }
        protected override void OnRender(DrawingContext dc)
        {
            // Paints the background, then the grid over the full render size, then the border.
            // Item visuals are drawn separately through the container visual.
            base.OnRender(dc);
            Rect rect = new Rect(this.RenderSize);
            dc.DrawRectangle(Background, null, rect);
            if (GridDraw)
            {
                DrawGrid(dc, rect);
            }
            DrawBorder(dc, rect);
        }
        protected override Size MeasureOverride(Size availableSize)
        {
            // In a row layout the control is sized by the elements of Children alone.
            if (LayoutMode == LayoutMode.Horizontal)
            {
                // In the row layout, MeasureRow decides the size, and viewport, jumps and item
                // visuals are not updated here.
                return MeasureRow();
            }
            Size result = base.MeasureOverride(availableSize);
            // The available size becomes the viewport. It is in zoomed units because the scale is
            // a render transform, not a layout transform.
            this.viewportWidth = availableSize.Width;
            this.viewportHeight = availableSize.Height;
            if (IsInPlaceEditing)
            {
                // Any running in-place edit is stopped on each measure pass outside the row
                // layout.
                inPlaceEditor.Stop();
            }
            if (ScrollOwner != null)
            {
                // Tells the ScrollViewer to read extent, viewport and offsets again.
                ScrollOwner.InvalidateScrollInfo();
            }
            // If an interaction is active, jumpsDirty stays true, so the first measure pass after
            // the interaction ends does the work.
            bool updateLinkJumps = CanShowJumps && jumpsDirty && !IsInteractionActive();
            if (updateLinkJumps)
            {
                jumpsDirty = false;
                // recompute the jumps of all links
                IEnumerable<Link> links = Items.OfType<Link>();
                // Jumps are recomputed for every link at once, since any link can cross any other.
                this.linkJumpCalculator.UpdateJumps(links);
            }
            // Must come after the jump update so links render with their new crossings.
            UpdateVisuals();
            if (double.IsInfinity(availableSize.Width) || double.IsInfinity(availableSize.Height))
            {
                // An infinite available size, as under an unconstrained parent, yields a fixed
                // desired size of 100 by 100.
                return new Size(100, 100);
            }
            // Divides by the zoom because the render transform scales the result back up. A
            // 1000-wide diagram at Zoom 2 in a 400 viewport gives (2000 + 400) / 2 = 1200.
            return new Size(ExtentWidth / zoomTransform.ScaleX, ExtentHeight / zoomTransform.ScaleY);
        }
        private void UpdateVisuals()
        {
            // Virtual mode rebuilds the visible set on every pass, so NeedsRender flags are not
            // consulted.
            if (IsVirtualizing)
            {
                // virtualization mode
                UpdateVisibleItems();
                return;
            }
            // display all items
            bool updateLinkJumps = CanShowJumps && jumpsDirty && !IsInteractionActive();
            // OfType on a List of Item only drops null entries. Each flagged item has its flag
            // cleared before it renders.
            IEnumerable<Item> filter = Items.OfType<Item>().Where(e => e.NeedsRender);
            foreach (Item item in filter)
            {
                item.NeedsRender = false;
                item.Render();
                if (item is Link)
                {
                    // When jumps are due, the link of every crossing recorded on a re-rendered
                    // link is rendered as well.
                    if (updateLinkJumps)
                    {
                        Link link = item as Link;
                        if (link.SegmentCrossings != null)
                        {
                            for (int i = 0; i < link.SegmentCrossings.Length; i++)
                            {
                                List<LinkSegmentPoint> list = link.SegmentCrossings[i];
                                if (list != null)
                                {
                                    foreach (LinkSegmentPoint jump in list)
                                    {
                                        jump.Link.Render();
                                    }
                                }
                            }
                        }
                    }
                }
                // The Contains check keeps a visual from being added twice, which VisualCollection
                // would reject because the visual already has a parent.
                if (!Visual.Children.Contains(item.Visual))
                {
                    Visual.Children.Add(item.Visual);
                }
            }
        }
        /// <summary>
        /// Update GraphRect property and raise ChangeExtend event if needed
        /// </summary>
        internal void RefreshGraphBounds()
        {
            // Skipped during BeginUpdate. EndUpdate calls it again when the count returns to zero.
            if (this.updateCount != 0)
            {
                return;
            }
            Rect rect = ComputeGraphBounds();
            // ExtentChanged fires only when the recomputed rectangle actually differs.
            if (!rect.Equals(this.GraphRect))
            {
                this.GraphRect = rect;
                RaiseExtentChanged();
            }
        }
        /// <summary>
        /// Update GraphRect property with a new Item and raise ChangeExtend event if needed
        /// </summary>
        internal void ExpandGraphBounds(Item newItem, bool fireExtentChanged, bool isWorldCoordinates)
        {
            if (this.updateCount != 0)
            {
                return;
            }
            // Unions one rectangle instead of scanning all items, so it can only grow GraphRect.
            // Removals go through RefreshGraphBounds to shrink it.
            Rect graphRect = Rect.Union(this.GraphRect, newItem.Bounds);
            if (!graphRect.Equals(this.GraphRect))
            {
                this.GraphRect = graphRect;
                RaiseExtentChanged();
            }
        }
        /// <summary>
        /// Compute bounds for GraphRect property.
        /// </summary>
        private Rect ComputeGraphBounds()
        {
            // Starts from default(Rect), which is (0,0,0,0), not Rect.Empty, so the result always
            // includes the origin. Items spanning 100 to 300 on both axes give bounds from 0 to
            // 300.
            Rect bounds = default(Rect);
            foreach (Item item in Items)
            {
                bounds = Rect.Union(bounds, item.Bounds);
            }
            return bounds;
        }
        internal Rect GetViewportDiagramRect()
        {
            double hMargin = 0;
            double vMargin = 0;
            // Converts the scroll window back to diagram units by dividing by the zoom. At Zoom 2,
            // an offset of 100 and a viewport of 600 give x 50 and width 300. The margins are
            // zero, so nothing beyond the viewport is included.
            double x = (HorizontalOffset - hMargin) / zoomTransform.ScaleX;
            double y = (VerticalOffset - vMargin) / zoomTransform.ScaleY;
            double width = (ViewportWidth + 2 * hMargin) / zoomTransform.ScaleX;
            double height = (ViewportHeight + 2 * vMargin) / zoomTransform.ScaleY;
            return new Rect(x, y, width, height);
        }
        /// <summary>
        /// Update visual container
        /// </summary>
        private void UpdateVisibleItems()
        {
            // only display visible items
            Rect rect = GetViewportDiagramRect();
            // Clears and rebuilds the container on every call, so visuals are added in Items
            // order.
            VisualCollection visuals = Visual.Children;
            visuals.Clear();
            foreach (Item item in Items)
            {
                // Rect.Intersect returns Rect.Empty only when the rectangles do not meet, so an
                // item that just touches the viewport edge is still rendered.
                if (Rect.Intersect(rect, item.Bounds) != Rect.Empty)
                {
                    item.Render();
                    visuals.Add(item.Visual);
                }
            }
        }
        private void HandleMouseDown(MouseButtonEventArgs e)
        {
            // A double click stops the in-place edit that the first click's release may have
            // started.
            if (e.ClickCount == 2)
            {
                inPlaceEditor.Stop();
            }
            // Drag state is reset on every press. It is set again below only if this press should
            // move items.
            isDraggingItems = false;
            Point pt = e.GetPosition(this);
            bool moveItem = false;
            bool moveCaption = false;
            bool creatingNode = false;
            bool creatingCaption = false;
            bool zoomBox = false;
            bool panBox = false;
            bool selectBox = false;

            // Ctrl or Shift counts as a modifier only when multiselection is allowed.
            bool multiSelect = CanMultiSelect && (IsControlKeyDown || IsShiftKeyDown);

            // Every press starts as a click. HandleMouseMove clears this once the drag threshold
            // is passed.
            isClickPending = true;
            IsMoving = false;
            IsCreatingNode = false;
            IsPanning = false;
            IsSelecting = false;

            mouseDownPoint = pt;
            snappedMousePoint = pt;
            // Without a ScrollOwner, scrollOwnerMousePoint keeps its previous value.
            if (ScrollOwner != null)
            {
                scrollOwnerMousePoint = e.GetPosition(ScrollOwner);
            }
            if (GridSnap)
            {
                // Only the copy used for auto-scroll moves is snapped. mouseDownPoint keeps the
                // exact position for the threshold test.
                snappedMousePoint = SnapToGrid(snappedMousePoint);
            }
            ItemSet itemSet = IsUnselectableItemHitable ? ItemSet.Items : ItemSet.SelectableItems;
            Item item = this.HitManager.HitTest(pt, itemSet);
            // A hit item that is not selectable is treated the same as empty background.
            if (item != null && item.IsSelectable)
            {
                if (item is Link)
                {
                    if (item.IsSelected)
                    {
                        pressTarget = (multiSelect ? PressTarget.ModifiedLinkSelectedPress : PressTarget.LinkSelectedPress);
                    }
                    else
                    {
                        pressTarget = (multiSelect ? PressTarget.ModifiedLinkUnselectedPress : PressTarget.LinkUnselectedPress);
                    }
                }
                else if (item is Node)
                {
                    if (item.IsSelected)
                    {
                        pressTarget = (multiSelect ? PressTarget.ModifiedNodeSelectedPress : PressTarget.NodeSelectedPress);
                    }
                    else
                    {
                        pressTarget = (multiSelect ? PressTarget.ModifiedNodeUnselectedPress : PressTarget.NodeUnselectedPress);
                    }
                    // Kept only for node presses. Other press kinds leave the previous value.
                    pressedNode = item as Node;
                }
                else if (item is Caption)
                {
                    if (item.IsSelected)
                    {
                        pressTarget = multiSelect ? PressTarget.ModifiedCaptionSelectedPress : PressTarget.CaptionSelectedPress;
                    }
                    else
                    {
                        pressTarget = multiSelect ? PressTarget.ModifiedCaptionUnselectedPress : PressTarget.CaptionUnselectedPress;
                    }
                }
            }
            else
            {
                // A background press with a modifier becomes ModifiedBackgroundPress. No case
                // below handles it, so the selection is kept and nothing starts.
                pressTarget = multiSelect ? PressTarget.ModifiedBackgroundPress : PressTarget.BackgroundPress;
            }
            switch (pressTarget)
            {
                case PressTarget.BackgroundPress:
                    // if something was selected : remove selection
                    UnselectAll();

                    // Exactly one action is picked from MouseSelection. The last branch covers
                    // Select, the only value left.
                    if (this.MouseSelection == MouseSelection.Node)
                    {
                        if (CanDrawNode)
                        {
                            // create a node
                            creatingNode = true;
                        }
                    }
                    else if (this.MouseSelection == MouseSelection.Caption)
                    {
                        if (CanDrawCaption)
                        {
                            // create a caption
                            creatingCaption = true;
                        }
                    }
                    else if (this.MouseSelection == MouseSelection.Pan)
                    {
                        // create pan box
                        panBox = true;
                    }
                    else if (this.MouseSelection == MouseSelection.Zoom)
                    {
                        // create zoom box
                        zoomBox = true;
                    }
                    else if (this.MouseSelection != MouseSelection.Node && MouseSelection != MouseSelection.Caption
                        && this.MouseSelection != MouseSelection.Pan && this.MouseSelection != MouseSelection.Zoom)
                    {
                        // create selection box
                        selectBox = true;
                    }
                    break;

                // A plain press on an unselected link makes it the only selection but does not
                // start a move. Only a press on an already selected link can.
                case PressTarget.LinkUnselectedPress:
                    // first, unselect all items
                    UnselectAll();
                    // then select the link
                    if (item != null) //@0726
                    {
                        item.IsSelected = true;
                    }
                    break;
                case PressTarget.NodeUnselectedPress:
                    // unselect all, then select the node

                    UnselectAll();

                    if (item != null) //@0726
                    {
                        item.IsSelected = true;

                        // move item?
                        Node n = (Node)item;

                        // A drag starts only if the node may move along at least one axis.
                        if (CanMoveItems)
                        {
                            if (n.IsXMoveable || n.IsYMoveable)
                            {
                                moveItem = true;
                            }
                        }
                    }
                    break;
                case PressTarget.CaptionUnselectedPress:
                    // unselect all, then select the caption

                    UnselectAll();

                    if (item != null) //@0726
                    {
                        item.IsSelected = true;

                        // move item?
                        Caption c = (Caption)item;

                        // Captions follow the same per-axis rule as nodes.
                        if (CanMoveItems)
                        {
                            if (c.IsXMoveable || c.IsYMoveable)
                            {
                                moveCaption = true;
                            }
                        }
                    }
                    break;
                // Pressing a node that is already selected keeps the rest of the selection, so a
                // multi-item selection can be dragged together.
                case PressTarget.NodeSelectedPress:
                    // move item?
                    if (item != null)
                    {
                        Node n = (Node)item;

                        // @am28 : check if CanMoveItems
                        if (CanMoveItems)
                        {
                            if (n.IsXMoveable || n.IsYMoveable)
                            {
                                moveItem = true;
                            }
                        }
                    }
                    break;
                case PressTarget.CaptionSelectedPress:
                    // move item?
                    if (item != null)
                    {
                        Caption c = (Caption)item;

                        // @am28 : check if CanMoveItems
                        if (CanMoveItems)
                        {
                            if (c.IsXMoveable || c.IsYMoveable)
                            {
                                moveCaption = true;
                            }
                        }
                    }
                    break;
                // Modifier presses toggle the hit item's selection and never start a drag.
                case PressTarget.ModifiedNodeUnselectedPress:
                case PressTarget.ModifiedNodeSelectedPress:
                case PressTarget.ModifiedCaptionUnselectedPress:
                case PressTarget.ModifiedCaptionSelectedPress:
                case PressTarget.ModifiedLinkUnselectedPress:
                case PressTarget.ModifiedLinkSelectedPress:
                    if (item != null)
                    {
                        item.IsSelected = !item.IsSelected;
                    }
                    break;
                case PressTarget.LinkSelectedPress:
                    // @039 : check CanMoveItems
                    if (CanMoveItems)
                    {
                        moveItem = true;
                    }
                    break;
            }
            if (moveItem)
            {
                // Capture keeps move and release events coming while the pointer is outside the
                // control during the drag.
                this.CaptureMouse();
                isDraggingItems = true;
                return;
            }
            // A caption drag is set up exactly like a node drag. HandleMouseMove does not tell
            // them apart.
            if (moveCaption)
            {
                this.CaptureMouse();
                isDraggingItems = true;
                return;
            }
            if (creatingNode)
            {
                // Drawing a node, drawing a caption, selecting and zooming are all handled by
                // adorners created at the press point.
                ShowNodeCreateSelectionBox(pt);
                return;
            }
            if (creatingCaption)
            {
                ShowCaptionCreateSelectionBox(pt);
                return;
            }
            if (selectBox)
            {
                ShowSelectionBox(pt);
                return;
            }
            if (panBox)
            {
                // Capture is taken and PanManager starts. HandleMouseMove and HandleMouseUp send
                // everything to it while IsPanning is set.
                IsPanning = true;
                this.CaptureMouse();
                PanManager.BeginPan(this);
                return;
            }
            if (zoomBox)
            {
                ShowZoomBox(pt);
            }
        }
        /// <summary>
        /// Without an adorner layer above the control, no box appears and the press does nothing
        /// more.
        /// </summary>
        private void ShowSelectionBox(Point p)
        {
            // show selection box
            AdornerLayer myAdornerLayer = AdornerLayer.GetAdornerLayer(this);
            if (myAdornerLayer != null)
            {
                SelectionAdorner adorner = new SelectionAdorner(this, p);
                if (adorner != null)
                {
                    myAdornerLayer.Add(adorner);
                }
            }
        }
        /// <summary>
        /// Adds a zoom box adorner that starts at the press point.
        /// </summary>
        private void ShowZoomBox(Point p)
        {
            // show zoom box
            AdornerLayer myAdornerLayer = AdornerLayer.GetAdornerLayer(this);
            if (myAdornerLayer != null)
            {
                ZoomAdorner adorner = new ZoomAdorner(this, p);
                if (adorner != null)
                {
                    myAdornerLayer.Add(adorner);
                }
            }
        }

        /// <summary>
        /// Adds the node drawing adorner that starts at the press point. Node creation itself
        /// happens outside this method.
        /// </summary>
        private void ShowNodeCreateSelectionBox(Point p)
        {
            // show node creation box
            AdornerLayer myAdornerLayer = AdornerLayer.GetAdornerLayer(this);
            if (myAdornerLayer != null)
            {
                NodeDrawAdorner adorner = new NodeDrawAdorner(this, p);
                if (adorner != null)
                {
                    myAdornerLayer.Add(adorner);
                }
            }
        }

        /// <summary>
        /// Adds the caption drawing adorner. It is skipped if no adorner layer is found.
        /// </summary>
        private void ShowCaptionCreateSelectionBox(Point p)
        {
            // show caption creation box
            AdornerLayer myAdornerLayer = AdornerLayer.GetAdornerLayer(this);
            if (myAdornerLayer != null)
            {
                CaptionDrawAdorner adorner = new CaptionDrawAdorner(this, p);
                if (adorner != null)
                {
                    myAdornerLayer.Add(adorner);
                }
            }
        }

        private void HandleMouseMove(MouseEventArgs e)
        {
            // Panning comes first. Otherwise, while a drag is armed and the button is down, the
            // method waits for the threshold, then either lets auto-scroll move the items or moves
            // them to the pointer.
            Point p = e.GetPosition(this);
            if (ScrollOwner != null)
            {
                scrollOwnerMousePoint = e.GetPosition(ScrollOwner);
            }
            if (IsPanning)
            {
                PanManager.Pan(this, scrollOwnerMousePoint);
                return;
            }
            ItemSet itemSet = IsUnselectableItemHitable ? ItemSet.Items : ItemSet.SelectableItems;
            Item item = this.HitManager.HitTest(p, itemSet);
            if (isDraggingItems && Mouse.LeftButton == MouseButtonState.Pressed)
            {
                if (isClickPending)
                {
                    // Movement under moveStartDistance on both axes keeps the press a click. From
                    // (100,100), moving to (105,103) does nothing, while moving to (109,100)
                    // starts the drag.
                    if (System.Math.Abs(p.X - mouseDownPoint.X) < moveStartDistance && System.Math.Abs(p.Y - mouseDownPoint.Y) < moveStartDistance)
                    {
                        return;
                    }
                    isClickPending = false;
                }
                // When TryAutoScroll returns true, items are moved by TimerScrollOnTick, which is
                // passed to it, instead of directly for this event.
                if (!AutoScrollManager.TryAutoScroll(this, TimerScrollOnTick))
                {
                    ItemDragHelper.MoveItems(this, p);
                }
            }
        }
        private void HandleMouseUp(MouseButtonEventArgs e)
        {
            // Ends panning and returns. Otherwise the method ends a real move, releases capture,
            // and may start in-place editing.
            if (IsPanning)
            {
                IsPanning = false;
                PanManager.EndPan(this);
                ReleaseMouseCapture();
                return;
            }
            // A press that never passed the threshold has nothing to end.
            if ((!isClickPending) && IsMoving)
            {
                ItemDragHelper.EndMove(this);
            }

            ReleaseMouseCapture();

            int timeStamp = e.Timestamp;
            // Releases must be more than 1000 ms apart. The first release of a double click can
            // start editing, and the second press, with ClickCount 2, stops it in HandleMouseDown.
            bool timeSinceLastUp = (timeStamp - this.lastMouseUpTime > 1000);
            lastMouseUpTime = timeStamp;

            if (CanEditContentItem)
            {
                // Only a press on an item that was already selected before the press qualifies, so
                // the first click selects and a later click edits.
                if (pressTarget == PressTarget.NodeSelectedPress || pressTarget == PressTarget.CaptionSelectedPress)
                {
                    if (isClickPending && e.ClickCount != 2)
                    {
                        if (timeSinceLastUp)
                        {
                            inPlaceEditor.Start();
                        }
                    }
                }
            }
            // Redraws after every release, including clicks that changed nothing.
            InvalidateVisual();
        }

        private void TimerScrollOnTick(object sender, EventArgs args)
        {
            // On each auto-scroll tick, the snapped press point is offset by the scroll delta and
            // items are moved there, so they follow the scroll while the pointer stays still.
            if (isDraggingItems)
            {
                // Get the Delta
                Point p = AutoScrollManager.GetScrollDelta(this, true);
                Point newPos = new Point(snappedMousePoint.X + p.X, snappedMousePoint.Y + p.Y);
                // Grow the rectangle
                ItemDragHelper.MoveItems(this, newPos);
            }
        }

        internal void BringSelectionToFront()
        {
            // Joins an undo action that is already open, or opens a ZOrder action and closes it at
            // the end, so the change undoes as one step.
            bool hasActionBeenRecorded = false;
            if (this.TaskManager.IsRecording)
            {
                hasActionBeenRecorded = this.TaskManager.IsActionStarted();
                if (hasActionBeenRecorded == false)
                {
                    this.TaskManager.StartAction(Action.ZOrder);
                }
            }
            IEnumerable<Item> selectedItems = SelectedItems.OrderBy(e => e.ZIndex).ToList();
            // Every selected item gets the same ZIndex, one below the item count in virtual mode
            // or the visual count otherwise. With 5 visuals, each selected item gets 4.
            int z = IsVirtualizing ? Items.Count : Visual.Children.Count;
            foreach (Item item in selectedItems)
            {
                item.ZIndex = z - 1;
            }
            if (this.TaskManager.IsRecording)
            {
                if (hasActionBeenRecorded == false)
                {
                    this.TaskManager.EndAction();
                }
            }
        }
        internal void SendSelectionToBack()
        {
            bool hasActionBeenRecorded = false;
            if (this.TaskManager.IsRecording)
            {
                hasActionBeenRecorded = this.TaskManager.IsActionStarted();
                if (hasActionBeenRecorded == false)
                {
                    this.TaskManager.StartAction(Action.ZOrder);
                }
            }
            // Every selected item gets ZIndex 0. Other items keep their values.
            IEnumerable<Item> selectedItems = SelectedItems.OrderByDescending(e => e.ZIndex).ToList();
            foreach (Item item in selectedItems)
            {
                item.ZIndex = 0;
            }
            // TaskManager: finalize the undo record
            if (this.TaskManager.IsRecording)
            {
                if (hasActionBeenRecorded == false)
                {
                    this.TaskManager.EndAction();
                }
            }
        }
        internal void SendSelectionBackward()
        {
            bool hasActionBeenRecorded = false;
            if (this.TaskManager.IsRecording)
            {
                hasActionBeenRecorded = this.TaskManager.IsActionStarted();
                if (hasActionBeenRecorded == false)
                {
                    this.TaskManager.StartAction(Action.ZOrder);
                }
            }
            // Walks the selection from lowest ZIndex upward. Each item drops by one, but not below
            // its position i in that order, so selected items already packed at the bottom stay
            // where they are.
            IEnumerable<Item> selectedItems = SelectedItems.OrderBy(e => e.ZIndex).ToList();
            for (int i = 0; i < selectedItems.Count(); i++)
            {
                int z = selectedItems.ElementAt(i).ZIndex;
                // Example: selected items at ZIndex 0 and 3. The first stays at 0 because max(0,
                // −1) = 0. The second goes to max(1, 2) = 2, and the first other item found at 2
                // takes 3.
                int z2 = Math.Max(i, z - 1);
                if (z != z2)
                {
                    selectedItems.ElementAt(i).ZIndex = z2;
                    // The swap partner is the first item in Items order that holds the target
                    // index, whether it is selected or not.
                    IEnumerable<Item> others = Items.Where(e => e != selectedItems.ElementAt(i));
                    foreach (Item other in others)
                    {
                        if (other.ZIndex == z2)
                        {
                            other.ZIndex = z;
                            break;
                        }
                    }
                }
            }
            if (this.TaskManager.IsRecording)
            {
                if (hasActionBeenRecorded == false)
                {
                    this.TaskManager.EndAction();
                }
            }
        }
        internal void BringSelectionForward()
        {
            bool hasActionBeenRecorded = false;
            if (this.TaskManager.IsRecording)
            {
                hasActionBeenRecorded = this.TaskManager.IsActionStarted();
                if (hasActionBeenRecorded == false)
                {
                    this.TaskManager.StartAction(Action.ZOrder);
                }
            }
            // Mirror of SendSelectionBackward: walks from the highest ZIndex down, and each item
            // rises by one but not above count − 1 − i.
            IEnumerable<Item> selectedItems = SelectedItems.OrderByDescending(e => e.ZIndex).ToList();
            int z = IsVirtualizing ? Items.Count : Visual.Children.Count;
            for (int i = 0; i < selectedItems.Count(); i++)
            {
                int z1 = selectedItems.ElementAt(i).ZIndex;
                // With 5 visuals and selected items at 4 and 2, the first stays at min(4, 5) = 4.
                // The second moves to min(3, 3) = 3 and swaps with the first item holding 3.
                int z2 = Math.Min(z - 1 - i, z1 + 1);
                if (z1 != z2)
                {
                    selectedItems.ElementAt(i).ZIndex = z2;
                    IEnumerable<Item> others = Items.Where(e => e != selectedItems.ElementAt(i));
                    foreach (Item other in others)
                    {
                        if (other.ZIndex == z2)
                        {
                            other.ZIndex = z1;
                            break;
                        }
                    }
                }
            }
            if (this.TaskManager.IsRecording)
            {
                if (hasActionBeenRecorded == false)
                {
                    this.TaskManager.EndAction();
                }
            }
        }

        internal void AddNodeInternal(Node node)
        {
            // OnNodeCreating event: check limits
            if (forceEvents || !IsInteractiveEventsOnly)
            {
                // NodeCreating sees only the planned bounds. If a handler cancels, nothing has
                // been changed yet.
                NodeCreatingEventArgs e = new NodeCreatingEventArgs(node.Bounds);
                OnNodeCreating(e);
                if (e.Cancel.Cancel)
                {
                    return;
                }
            }
            // add it
            node.AddFlow = this;
            // The node joins Items only after it has its AddFlow reference. Callers must pass a
            // non-null node.
            Items.Add(node);
            // update graph rect
            ExpandGraphBounds(node, false, true);
            // virtual mode : don't add now
            if (!IsVirtualizing)
            {
                // In virtual mode, the visual is added later by UpdateVisibleItems, and only if
                // the node is in view.
                node.Render();
                Visual.Children.Add(node.Visual);
            }
            // relayout
            InvalidateMeasure();
            // record node add
            if (this.TaskManager.IsRecording)
            {
                // The add task is submitted after the node is fully in place, so undoing it starts
                // from a complete state.
                this.TaskManager.SubmitTask(new NodeAddTask(node));
            }
            // fire OnNodeCreated event
            if (forceEvents || !IsInteractiveEventsOnly)
            {
                // NodeCreated fires last, after rendering and task recording.
                RaiseNodeCreated(node);
            }
        }

        internal void RemoveNodeInternal(Node node)
        {
            // Null is ignored, but a node not in Items still goes through the full sequence.
            if (node == null)
            {
                return;
            }
            // fire OnNodeDeleting event: check limits
            if (!IsInteractiveEventsOnly)
            {
                // Removal events ignore forceEvents. They fire only when IsInteractiveEventsOnly
                // is false.
                NodeDeletingEventArgs e = new NodeDeletingEventArgs(node);
                OnNodeDeleting(e);
                if (e.Cancel.Cancel)
                {
                    return;
                }
            }
            // task 
            bool hasActionBeenRecorded = false;
            if (this.TaskManager.IsRecording)
            {
                // if a group was already started, nothing to do
                hasActionBeenRecorded = this.TaskManager.IsActionStarted();
                if (hasActionBeenRecorded == false)
                {
                    // nothing was done, initiate a group for the node remove task
                    this.TaskManager.StartAction(Action.NodeRemove);
                }
            }
            // An in-place edit of the node is stopped before the node is taken apart.
            if (node.IsEditing)
            {
                inPlaceEditor.Stop();
            }
            if (node.IsSelected)
            {
                // Deselected while the node is still in Items.
                node.IsSelected = false;
            }
            node.Detach();
            // Links are copied to an array because RemoveLinkInternal removes each link from
            // node.Links while this loop runs. The loop walks from the end.
            Link[] links = node.Links.ToArray();
            int n = links.Length;
            for (int i = n - 1; i >= 0; i--)
            {
                Link link = links[i];
                if (link != null)
                {
                    // it is possible that the link has already been removed
                    if (link.AddFlow != null)
                    {
                        // The first time a link flagged for deferred removal is seen, it is only
                        // marked layout-dirty. If it is already dirty, it is removed now.
                        if (link.IsDeferredRemoval && !link.IsLayoutDirty)
                        {
                            link.IsLayoutDirty = true;
                        }
                        else
                        {
                            RemoveLinkInternal(link);
                        }
                    }
                }
            }
            // record node remove task
            if (this.TaskManager.IsRecording)
            {
                // The node's remove task comes after the remove tasks of its links, inside the
                // same action.
                this.TaskManager.SubmitTask(new NodeRemoveTask(node));
            }
            // remove node
            Visual.Children.Remove(node.Visual);
            bool removed = Items.Remove(node);
            // reset items container
            node.AddFlow = null;
            // relayout
            InvalidateMeasure();
            // task
            if (this.TaskManager.IsRecording && hasActionBeenRecorded == false)
            {
                // Closes the action only if this method opened it.
                this.TaskManager.EndAction();
            }
            if (!IsInteractiveEventsOnly)
            {
                // NodeDeleted sees a node whose AddFlow is already null.
                RaiseNodeDeleted(node);
            }
        }

        internal void AddCaptionInternal(Caption caption)
        {
            // Null is ignored. A caption that already has an AddFlow, including this control,
            // throws AddFlowException, so it cannot be added twice.
            if (caption == null)
            {
                return;
            }
            if (caption.AddFlow != null)
            {
                throw new AddFlowException(Messages.CaptionOwnership);
            }
            // OnCaptionCreating event: check limits
            if (forceEvents || !IsInteractiveEventsOnly)
            {
                // CaptionCreating sees only the planned bounds and can cancel before anything
                // changes.
                CaptionCreatingEventArgs e = new CaptionCreatingEventArgs(caption.Bounds);
                OnCaptionCreating(e);
                if (e.Cancel.Cancel)
                {
                    return;
                }
            }
            // add it
            caption.AddFlow = this;
            // Joins Items before it is linked to its owner, so ArrangeCaptions sees it as part of
            // the diagram.
            Items.Add(caption);
            // An owned caption is also added to its owner's Captions. A ContentItem owner
            // rearranges its captions. On a Link, the anchor is put at the fraction
            // AnchorPositionOnLink along the link.
            if (caption.Owner != null)
            {
                caption.Owner.Captions.Add(caption);
                if (caption.Owner is ContentItem)
                {
                    (caption.Owner as ContentItem).ArrangeCaptions();
                }
                else if (caption.Owner is Link)
                {
                    caption.AnchorPoint = (caption.Owner as Link).GetPointAtFraction(caption.AnchorPositionOnLink);
                }
            }
            // update graph rect
            ExpandGraphBounds(caption, false, true);
            // virtual mode : don't add now
            if (!IsVirtualizing)
            {
                // As with nodes, virtual mode leaves adding the visual to UpdateVisibleItems.
                caption.Render();
                Visual.Children.Add(caption.Visual);
            }
            // relayout
            InvalidateMeasure();
            // record caption add
            if (this.TaskManager.IsRecording)
            {
                // Recorded after the caption is attached to its owner.
                this.TaskManager.SubmitTask(new CaptionAddTask(caption));
            }
            // fire OnCaptionCreated event
            if (forceEvents || !IsInteractiveEventsOnly)
            {
                RaiseCaptionCreated(caption);
            }
        }

        internal void RemoveCaptionInternal(Caption caption)
        {
            // Same sequence as node removal, but there are no dependent links. It opens a
            // NodeRemove action when none is already open.
            if (caption == null)
            {
                return;
            }
            // fire OnCaptionDeleting event: check limits
            if (!IsInteractiveEventsOnly)
            {
                CaptionDeletingEventArgs e = new CaptionDeletingEventArgs(caption);
                OnCaptionDeleting(e);
                if (e.Cancel.Cancel)
                {
                    return;
                }
            }
            // task 
            bool hasActionBeenRecorded = false;
            if (this.TaskManager.IsRecording)
            {
                // if a group was already started, nothing to do
                hasActionBeenRecorded = this.TaskManager.IsActionStarted();
                if (hasActionBeenRecorded == false)
                {
                    // nothing was done, initiate a group for the remove task
                    this.TaskManager.StartAction(Action.NodeRemove);
                }
            }
            // Stops an in-place edit of this caption before it is detached.
            if (caption.IsEditing)
            {
                inPlaceEditor.Stop();
            }
            if (caption.IsSelected)
            {
                caption.IsSelected = false;
            }
            caption.Detach();
            // record caption remove task
            if (this.TaskManager.IsRecording)
            {
                // The remove task is submitted before the caption leaves Items and its owner's
                // Captions.
                this.TaskManager.SubmitTask(new CaptionRemoveTask(caption));
            }
            // remove caption
            Visual.Children.Remove(caption.Visual);
            bool removed = Items.Remove(caption);
            // reset items container
            caption.AddFlow = null;
            // remove caption from owner
            if (caption.Owner != null)
            {
                // The owner keeps its reference to the caption until this line, after the caption
                // has already left Items.
                removed = caption.Owner.Captions.Remove(caption);
            }
            // relayout
            InvalidateMeasure();
            // task
            if (this.TaskManager.IsRecording && hasActionBeenRecorded == false)
            {
                this.TaskManager.EndAction();
            }
            if (!IsInteractiveEventsOnly)
            {
                // CaptionDeleted fires after the undo action is closed.
                RaiseCaptionDeleted(caption);
            }
        }

        internal void AddLinkInternal(Link link)
        {
            // OnLinkCreating event: check limits
            if (forceEvents || !IsInteractiveEventsOnly)
            {
                // LinkCreating receives only the planned origin and destination, and can cancel
                // before anything changes.
                LinkCreatingEventArgs e = new LinkCreatingEventArgs(link.Org, link.Dst);
                OnLinkCreating(e);
                if (e.Cancel.Cancel)
                {
                    return;
                }
            }
            // To prevent a task addition (@0703 Error when in tracking mode)
            this.TaskManager.SkipUndo = true;

            // add it
            link.AddFlow = this;
            Items.Add(link);
            // The link is added to both endpoints' link lists. For a link from a node to itself,
            // that one list gets it twice.
            link.Org.Links.Add(link);
            link.Dst.Links.Add(link);
            // compute pin info
            link.RerouteLink();
            // update link bounds
            link.UpdateBounds();
            // update graph rect			
            ExpandGraphBounds(link, false, true);
            // virtual mode : don't add now
            if (!IsVirtualizing)
            {
                link.Render();
                Visual.Children.Add(link.Visual);
            }
            // relayout
            InvalidateMeasure();
            // Reset before SubmitTask, otherwise the link's own add task would be skipped as well.
            this.TaskManager.SkipUndo = false;
            // Undo support: record link add
            if (this.TaskManager.IsRecording)
            {
                this.TaskManager.SubmitTask(new LinkAddTask(link));
            }
            // fire OnLinkCreated event
            if (forceEvents || !IsInteractiveEventsOnly)
            {
                // LinkCreated fires after rerouting, so handlers see final pins and bounds.
                RaiseLinkCreated(link);
            }
        }

        internal void RemoveLinkInternal(Link link)
        {
            // Ignores a null link or one missing either endpoint, since both endpoint link lists
            // are needed below.
            if (link == null || link.Org == null || link.Dst == null)
            {
                return;
            }
            // fire OnLinkDeleting event: check limits
            if (!IsInteractiveEventsOnly)
            {
                // LinkDeleting can cancel before the link is deselected or detached.
                LinkDeletingEventArgs e = new LinkDeletingEventArgs(link);
                OnLinkDeleting(e);
                if (e.Cancel.Cancel)
                {
                    return;
                }
            }
            // Deselected before the undo action is opened, so the selection change is not inside
            // the remove action.
            if (link.IsSelected)
            {
                link.IsSelected = false;
            }
            // Undo support: task 
            bool hasActionBeenRecorded = false;
            if (this.TaskManager.IsRecording)
            {
                // if a group was already started, nothing to do
                hasActionBeenRecorded = this.TaskManager.IsActionStarted();
                if (hasActionBeenRecorded == false)
                {
                    // nothing was done, initiate a group for the link remove task
                    this.TaskManager.StartAction(Action.LinkRemove);
                }
            }
            // Detached before the remove task is recorded and before the link leaves any list.
            link.Detach();
            // Task :  record link remove task
            if (this.TaskManager.IsRecording)
            {
                this.TaskManager.SubmitTask(new LinkRemoveTask(link));
            }
            // remove link
            Visual.Children.Remove(link.Visual);
            // For a link from a node to itself, these two Remove calls take both copies out of the
            // same list.
            link.Org.Links.Remove(link);
            bool removed = link.Dst.Links.Remove(link);
            // The link stays in Items until both endpoint lists have dropped it.
            Items.Remove(link);
            // reset items container
            link.AddFlow = null;
            // relayout
            InvalidateMeasure();
            // task
            if (this.TaskManager.IsRecording && hasActionBeenRecorded == false)
            {
                this.TaskManager.EndAction();
            }
            // fire OnLinkDeleted event
            if (!IsInteractiveEventsOnly)
            {
                // LinkDeleted fires after AddFlow has been cleared and the action closed.
                RaiseLinkDeleted(link);
            }
        }

        internal void ClearDiagram()
        {
            // Remove everything
            UnselectAll();
            // Undo history is discarded along with the items, so a clear cannot be undone. No
            // per-item events or tasks are produced.
            this.TaskManager.Clear();
            SelectedItems.Clear();
            Items.Clear();
            // Runs after the TaskManager is cleared, so the saved count matches the cleared task
            // count and IsChanged reads false.
            ResetChangedFlag();
            Visual.Children.Clear();
            // Offsets go back to 0 and GraphRect is recomputed, which with no items gives the zero
            // rectangle.
            SetHorizontalOffset(0);
            SetVerticalOffset(0);
            RefreshGraphBounds();
            InvalidateMeasure();
        }

        internal void DeleteSelection()
        {
            // With nothing selected, no undo action is opened.
            if (SelectedItems.Count == 0)
            {
                return;
            }
            // if a group was already started, nothing to do
            bool hasActionBeenRecorded = false;
            if (this.TaskManager.IsRecording)
            {
                hasActionBeenRecorded = this.TaskManager.IsActionStarted();
                if (hasActionBeenRecorded == false)
                {
                    this.TaskManager.StartAction(Action.DeleteSel);
                }
            }
            // Each kind is copied to an array because the removals change SelectedItems. Captions
            // go first, then links, so a node removal finds its selected links already gone.
            Caption[] captions = SelectedItems.OfType<Caption>().ToArray();
            foreach (Caption caption in captions)
            {
                RemoveCaptionInternal(caption);
            }
            Link[] links = SelectedItems.OfType<Link>().ToArray();
            foreach (Link link in links)
            {
                RemoveLinkInternal(link);
            }
            Node[] nodes = SelectedItems.OfType<Node>().ToArray();
            foreach (Node node in nodes)
            {
                RemoveNodeInternal(node);
            }
            // The removal methods do not refresh GraphRect, so it is recomputed once here after
            // everything is gone.
            RefreshGraphBounds();
            if (this.TaskManager.IsRecording)
            {
                if (hasActionBeenRecorded == false)
                {
                    this.TaskManager.EndAction();
                }
            }
        }
        internal void SelectAllItems()
        {
            // Selects only selectable items. Items that are already selected are set again.
            IEnumerable<Item> e = Items.OfType<Item>().Where(item => item.IsSelectable);
            foreach (Item item in e)
            {
                item.IsSelected = true;
            }
        }
        internal void ClearSelection()
        {
            // Walks from the end while clearing IsSelected, which keeps the index valid if
            // clearing an item drops it from SelectedItems.
            for (int i = SelectedItems.Count - 1; i >= 0; i--)
            {
                SelectedItems[i].IsSelected = false;
            }
        }
        /// <summary>
        /// Select items contained in the rectangle.
        /// </summary>
        /// <param name="rect"></param>
        internal void SelectItemsInsideRect(Rect rect)
        {
            // Replaces the selection. Each visual's ContentBounds, the drawn extent, is tested
            // rather than the item's Bounds, and only items wholly inside rect are picked.
            UnselectAll();
            foreach (Item item in Items)
            {
                Rect boundsItem = item.Visual.ContentBounds;
                if (rect.Contains(boundsItem))
                {
                    if (item.IsSelectable)
                    {
                        item.IsSelected = true;
                    }
                }
            }
        }
        /// <summary>
        /// Select items intersecting the rectangle.
        /// </summary>
        /// <param name="rect"></param>
        internal void SelectItemsIntersectingRect(Rect rect)
        {
            // Same as SelectItemsInsideRect, but touching the rectangle is enough.
            UnselectAll();
            foreach (Item item in Items)
            {
                Rect boundsItem = item.Visual.ContentBounds;
                if (rect.IntersectsWith(boundsItem))
                {
                    if (item.IsSelectable)
                    {
                        item.IsSelected = true;
                    }
                }
            }
        }
        private void ZoomToRect(Rect r)
        {
            // Empty or zero-sized rectangles are ignored, which also avoids division by zero.
            if (r.IsEmpty || r.Width == 0 || r.Height == 0)
            {
                return;
            }
            // Picks the smaller of the two ratios so the whole rectangle fits. A 600 by 400
            // viewport and a 300 by 100 rectangle at (50,20) give ratios 2 and 4, so Zoom becomes
            // 2 and the offsets 100 and 40.
            double hZoom = ViewportWidth / r.Width;
            double vZoom = ViewportHeight / r.Height;
            Zoom = hZoom > vZoom ? vZoom : hZoom;
            // Zoom is set first so the clamps in the offset setters use the new extent.
            SetHorizontalOffset(r.Left * Zoom);
            SetVerticalOffset(r.Top * Zoom);
        }
        /// <summary>
        /// Computes a snapped to grid point from given point.
        /// </summary>
        /// <param name="p"></param>
        /// <returns></returns>
        internal Point SnapToGrid(Point p)
        {
            Size gridSize = GridSize;
            // Truncates to integers, then rounds to the nearest cell multiple, with a remainder of
            // exactly half going up. With 16-wide cells, 23.7 becomes 23, whose remainder 7 is
            // below 8, so it snaps to 16. 24 has remainder 8 and snaps to 32.
            int x = (int)p.X;
            int y = (int)p.Y;
            int n;
            if (GridSize.Width > 0)
            {
                // Math.Max(1, ...) keeps the modulus nonzero for cells narrower than 1. For
                // negative coordinates the C# remainder is negative, so −5 has remainder −5 and
                // snaps to 0.
                n = x % Math.Max(1, (int)gridSize.Width);
                if (n < gridSize.Width / 2)
                {
                    x -= n;
                }
                else
                {
                    x += (int)gridSize.Width - n;
                }
            }
            if (GridSize.Height > 0)
            {
                n = y % Math.Max(1, (int)gridSize.Height);
                if (n < gridSize.Height / 2)
                {
                    y -= n;
                }
                else
                {
                    y += (int)gridSize.Height - n;
                }
            }
            return new Point(x, y);
        }

        internal void RebuildGridBrush()
        {
            // Builds a tiled DrawingBrush for GridStyle from GridColor and GridSize, then requests
            // a redraw. Tiles use absolute units, so one tile is one cell.
            Size s = GridSize;
            SolidColorBrush brush = new SolidColorBrush(GridColor);
            switch (GridStyle)
            {
                case GridStyle.Pixels:
                    {
                        GeometryDrawing drawing = new GeometryDrawing();
                        RectangleGeometry rectGeometry = new RectangleGeometry(new Rect(0, 0, 1, 1));
                        drawing.Brush = brush;
                        drawing.Geometry = rectGeometry;
                        DrawingBrush tileBrush = new DrawingBrush();
                        // One-unit dot per cell. The viewport starts half a cell in, so with 16 by
                        // 16 cells the dots sit at 8, 24, 40 on each axis. Stretch.None keeps the
                        // dot from growing to fill the tile.
                        tileBrush.Viewport = new Rect(s.Width / 2, s.Height / 2, s.Width, s.Height);
                        tileBrush.TileMode = TileMode.Tile;
                        tileBrush.ViewportUnits = BrushMappingMode.Absolute;
                        tileBrush.Stretch = Stretch.None;
                        tileBrush.Drawing = drawing;
                        this.gridBrush = tileBrush;
                    }
                    break;
                case GridStyle.Lines:
                    {
                        DrawingGroup drawingGroup = new DrawingGroup();
                        GeometryDrawing horLine = new GeometryDrawing();
                        horLine.Brush = brush;
                        // Each tile draws a one-unit line along its top edge and another along its
                        // left edge. Tiled, they form a full grid drawn at half opacity.
                        horLine.Geometry = new RectangleGeometry(new Rect(0, 0, s.Width, 1));
                        drawingGroup.Children.Add(horLine);
                        GeometryDrawing vertLine = new GeometryDrawing();
                        vertLine.Geometry = new RectangleGeometry(new Rect(0, 0, 1, s.Height));
                        vertLine.Brush = brush;
                        drawingGroup.Children.Add(vertLine);
                        DrawingBrush tileBrush = new DrawingBrush();
                        tileBrush.Viewport = new Rect(0, 0, s.Width, s.Height);
                        tileBrush.TileMode = TileMode.Tile;
                        tileBrush.ViewportUnits = BrushMappingMode.Absolute;
                        tileBrush.Opacity = 0.5;
                        tileBrush.Drawing = drawingGroup;
                        this.gridBrush = tileBrush;
                    }
                    break;
                case GridStyle.DottedLines:
                    {
                        GeometryDrawing horDottedLine = new GeometryDrawing();
                        RectangleGeometry horDottedLineGeometry = new RectangleGeometry(new Rect(0, 0, 1, 1));
                        horDottedLine.Brush = brush;
                        horDottedLine.Geometry = horDottedLineGeometry;
                        DrawingBrush horDottedLineTileBrush = new DrawingBrush();
                        // A 1 by 1 dot tiled every 4 units gives dashed edges with one lit unit in
                        // four, horizontally here and vertically below. The brush fills the cell's
                        // top and left strips, and the cell tile repeats at half opacity.
                        horDottedLineTileBrush.Viewport = new Rect(0, 0, 4, 1);
                        horDottedLineTileBrush.TileMode = TileMode.Tile;
                        horDottedLineTileBrush.ViewportUnits = BrushMappingMode.Absolute;
                        horDottedLineTileBrush.Stretch = Stretch.None;
                        horDottedLineTileBrush.Drawing = horDottedLine;

                        GeometryDrawing vertDottedLine = new GeometryDrawing();
                        RectangleGeometry vertDottedLineGeometry = new RectangleGeometry(new Rect(0, 0, 1, 1));
                        vertDottedLine.Brush = brush;
                        vertDottedLine.Geometry = vertDottedLineGeometry;
                        DrawingBrush vertDottedLineTileBrush = new DrawingBrush();
                        vertDottedLineTileBrush.Viewport = new Rect(0, 0, 1, 4);
                        vertDottedLineTileBrush.TileMode = TileMode.Tile;
                        vertDottedLineTileBrush.ViewportUnits = BrushMappingMode.Absolute;
                        vertDottedLineTileBrush.Stretch = Stretch.None;
                        vertDottedLineTileBrush.Drawing = vertDottedLine;

                        DrawingGroup drawingGroup = new DrawingGroup();
                        GeometryDrawing horLineGeometryDrawing = new GeometryDrawing();
                        horLineGeometryDrawing.Brush = horDottedLineTileBrush;
                        horLineGeometryDrawing.Geometry = new RectangleGeometry(new Rect(0, 0, s.Width, 1));
                        GeometryDrawing vertLine = new GeometryDrawing();
                        vertLine.Geometry = new RectangleGeometry(new Rect(0, 0, 1, s.Height));
                        vertLine.Brush = vertDottedLineTileBrush;
                        drawingGroup.Children.Add(horLineGeometryDrawing);
                        drawingGroup.Children.Add(vertLine);
                        DrawingBrush tileBrush = new DrawingBrush();
                        tileBrush.Viewport = new Rect(0, 0, s.Width, s.Height);
                        tileBrush.TileMode = TileMode.Tile;
                        tileBrush.ViewportUnits = BrushMappingMode.Absolute;
                        tileBrush.Opacity = 0.5;
                        tileBrush.Drawing = drawingGroup;
                        this.gridBrush = tileBrush;
                    }
                    break;
            }
            // Redraws the control so OnRender paints the new brush.
            InvalidateVisual();
        }
        /// <summary>
        /// Draw grid.
        /// </summary>
        /// <param name="dc"></param>
        /// <param name="rect"></param>
        private void DrawGrid(DrawingContext dc, Rect rect)
        {
            // Before RebuildGridBrush has run, gridBrush is null, and DrawRectangle with no brush
            // and no pen draws nothing.
            dc.DrawRectangle(this.gridBrush, null, rect);
        }
        /// <summary>
        /// Create the adorner that shows the pins of a node.
        /// </summary>
        /// <param name="item"></param>
        internal void ShowPinAdorner(Node item)
        {
            // Only the newest adorner is kept in pinAdorner, and HidePinAdorner removes only that
            // one.
            AdornerLayer myAdornerLayer = AdornerLayer.GetAdornerLayer(this);
            if (myAdornerLayer != null)
            {
                this.pinAdorner = new PinAdorner(this, item);
                myAdornerLayer.Add(this.pinAdorner);
            }
        }
        /// <summary>
        /// Remove the pin adorner.
        /// </summary>
        internal void HidePinAdorner()
        {
            // pinAdorner is cleared only when an adorner layer is found.
            AdornerLayer myAdornerLayer = AdornerLayer.GetAdornerLayer(this);
            if (myAdornerLayer != null)
            {
                myAdornerLayer.Remove(this.pinAdorner);
                this.pinAdorner = null;
            }
        }
        internal void ComputePinBounds(Node n)
        {
            // PinsLayout holds percentages of the node bounds. For a node at (100,50), 200 by 80,
            // a pin at (50,100) with PinSize 12 is centered at (200,130), so its square is
            // (194,124,12,12). A node with no PinsLayout leaves the list empty.
            pinBounds.Clear();
            if (n.PinsLayout != null)
            {
                double pinSize = PinSize;

                Rect nodeBounds = n.Bounds;

                for (int i = 0; i < n.PinsLayout.Count; i++)
                {
                    double xco = nodeBounds.Left + nodeBounds.Width / 100 * n.PinsLayout[i].X;
                    double yco = nodeBounds.Top + nodeBounds.Height / 100 * n.PinsLayout[i].Y;

                    pinBounds.Add(new Rect(xco - pinSize / 2, yco - pinSize / 2, pinSize, pinSize));
                }
            }
        }
        internal static bool HasValidDstPin(Link link)
        {
            // True only for a PinDstIndex inside the destination's Pins. A null Pins collection
            // means there is no valid pin.
            if (link.Dst.Pins != null)
            {
                return ((link.PinDstIndex >= 0) && (link.PinDstIndex < link.Dst.Pins.Count));
            }
            return false;
        }
        internal static bool HasValidOrgPin(Link link)
        {
            // Same rule for the origin: PinOrgIndex must be inside the origin's Pins.
            if (link.Org.Pins != null)
            {
                return ((link.PinOrgIndex >= 0) && (link.PinOrgIndex < link.Org.Pins.Count));
            }
            return false;
        }
        internal static Point GetLinkOrgPinPoint(Link link)
        {
            // Resolves the origin's pin point with GetPinPoint.
            return GetPinPoint(link.Org, link.PinOrgIndex);
        }

        internal static Point GetLinkDstPinPoint(Link link)
        {
            // Resolves the destination's pin point with GetPinPoint.
            return GetPinPoint(link.Dst, link.PinDstIndex);
        }

        internal static Point GetPinPoint(Node node, int index)
        {
            // With no PinsLayout, the node center (50 percent on both axes) is used whatever the
            // index. Otherwise the index must be within PinsLayout.
            Rect bounds = node.Bounds;
            PointCollection pins = node.PinsLayout;
            double x = pins != null ? node.PinsLayout[index].X : 50d;
            double y = pins != null ? node.PinsLayout[index].Y : 50d;
            double xco = bounds.Left + bounds.Width / 100 * x;
            double yco = bounds.Top + bounds.Height / 100 * y;
            return new Point(xco, yco);
        }
        internal bool IsInteractionActive()
        {
            // True during a move, resize, stretch or rotate. Jump recomputation waits while it is
            // true.
            return (this.IsMoving || this.IsResizing || this.IsStretching || this.IsRotating);
        }
        internal static bool HasLinkFromTo(Node node1, Node node2)
        {
            // Checks node1's links for one from node1 to node2, so direction matters: a link from
            // node2 to node1 does not count.
            bool isOtherNodeInFanIn = false;
            foreach (Link linkOrg in node1.Links)
            {
                if (linkOrg.Dst == node2)
                {
                    if (linkOrg.Org == node1)
                    {
                        isOtherNodeInFanIn = true;
                        break;
                    }
                }
            }
            return isOtherNodeInFanIn;
        }
        internal bool ValidateIncomingLink(Link link, Node otherNode)
        {
            // Checks in order that otherNode accepts incoming links, that a link to itself is
            // allowed, and, when multilinks are off, that the origin has no link to otherNode yet.
            // The first failing check raises its Error type if CanFireError is set and returns
            // false.
            if (!otherNode.IsInLinkable)
            {
                if (CanFireError)
                {
                    RaiseError(ErrorEventType.IncomingLinkError);
                }
                return false;
            }
            if (!CanReflexLink)
            {
                if (link.Org == otherNode)
                {
                    if (CanFireError)
                    {
                        RaiseError(ErrorEventType.ReflexiveError);
                    }
                    return false;
                }
            }
            if (!CanMultiLink)
            {
                if (link.Org.IsLinkedTo(otherNode))
                {
                    if (CanFireError)
                    {
                        RaiseError(ErrorEventType.MultilinkError);
                    }
                    return false;
                }
            }
            return true;
        }
        internal bool ValidateOutgoingLink(Link link, Node otherNode)
        {
            // Mirror for a new origin: otherNode must accept outgoing links, must differ from the
            // destination unless reflexive links are allowed, and must not already link to the
            // destination when multilinks are off.
            if (!otherNode.IsOutLinkable)
            {
                if (CanFireError)
                {
                    RaiseError(ErrorEventType.OutgoingLinkError);
                }
                return false;
            }
            if (!CanReflexLink)
            {
                if (link.Dst == otherNode)
                {
                    if (CanFireError)
                    {
                        RaiseError(ErrorEventType.ReflexiveError);
                    }
                    return false;
                }
            }
            if (!CanMultiLink)
            {
                if (link.Dst.IsLinkedFrom(otherNode))
                {
                    if (CanFireError)
                    {
                        RaiseError(ErrorEventType.MultilinkError);
                    }
                    return false;
                }
            }

            return true;
        }

        #endregion

        #region nested types
        internal enum Alignment
        {
            Start,
            Center,
            End,
            Stretch
        }

        /// <summary>
        /// Result of classifying a press in HandleMouseDown. Modified values mean Ctrl or Shift
        /// with multiselection enabled. The selected and unselected variants record the item's
        /// state before the press.
        /// </summary>
        private enum PressTarget
        {
            BackgroundPress,
            ModifiedBackgroundPress,
            NodeUnselectedPress,
            NodeSelectedPress,
            ModifiedNodeUnselectedPress,
            ModifiedNodeSelectedPress,
            CaptionUnselectedPress,
            CaptionSelectedPress,
            ModifiedCaptionUnselectedPress,
            ModifiedCaptionSelectedPress,
            LinkUnselectedPress,
            LinkSelectedPress,
            ModifiedLinkUnselectedPress,
            ModifiedLinkSelectedPress
        }
        #endregion
    }
}
