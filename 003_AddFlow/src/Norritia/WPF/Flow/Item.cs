using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows;
using System.Windows.Media;
using AddFlow.Internals;

namespace Norritia.WPF.Flow
{
    /// <summary>
    /// Marks an item that can be moved (see ContentItem.Location, IsXMoveable, IsYMoveable)
    /// </summary>
    public interface IMoveable
    {
    }

    /// <summary>
    /// Marks an item that can be resized (see ContentItem.Size, IsXSizeable, IsYSizeable)
    /// </summary>
    public interface ISizeable
    {
    }

    /// <summary>
    /// Marks an item that can be rotated (see ContentItem.RotationAngle, IsRotatable)
    /// </summary>
    public interface IRotatable
    {
    }

    /// <summary>
    /// Base class of the items of the diagram: nodes, captions and links. Each item draws itself
    /// into its own DrawingVisual, which the control keeps in its visual container.
    /// </summary>
    public abstract class Item
    {
        #region Fields

        private Rect bounds;
        private List<Caption> captions;
        private bool isSelected;
        private bool isSelectable = true;
        private bool isHitTestVisible = true;
        private bool needsRender = true;
        private string text;
        private object tooltip;
        private Brush stroke = Brushes.Black;
        private Brush fill;
        private Brush foreground = Brushes.Black;
        private double strokeThickness = 1;
        private DashStyle dashStyle = DashStyles.Solid;
        private FontFamily fontFamily = SystemFonts.MessageFontFamily;
        private double fontSize = SystemFonts.MessageFontSize;
        private FontStyle fontStyle = FontStyles.Normal;
        private FontWeight fontWeight = FontWeights.Normal;
        private FontStretch fontStretch = FontStretches.Normal;
        private bool fontUnderline;
        private bool fontStrikethrough;

        #endregion

        #region Properties

        /// <summary>
        /// The control the item belongs to, or null while it belongs to none
        /// </summary>
        [Browsable(false)]
        public AddFlow AddFlow { get; internal set; }

        /// <summary>
        /// The visual the item is drawn into; it is created at the first Render
        /// </summary>
        [Browsable(false)]
        public DrawingVisual Visual { get; internal set; }

        /// <summary>
        /// Bounding rectangle of the item, in diagram coordinates
        /// </summary>
        [Browsable(false)]
        public Rect Bounds
        {
            get { return bounds; }
            internal set { bounds = value; }
        }

        /// <summary>
        /// Captions owned by the item
        /// </summary>
        [Browsable(false)]
        public List<Caption> Captions
        {
            get { return captions; }
            internal set { captions = value; }
        }

        /// <summary>
        /// Selects or unselects the item. While the item belongs to a control, the control's
        /// SelectedItems and the selection handles follow, and SelectionChanged is raised.
        /// </summary>
        [Browsable(false)]
        public bool IsSelected
        {
            get { return isSelected; }
            set
            {
                if (isSelected == value)
                    return;
                isSelected = value;
                AddFlow flow = AddFlow;
                if (flow == null)
                    return;

                if (isSelected)
                {
                    if (!flow.SelectedItems.Contains(this))
                        flow.SelectedItems.Add(this);
                    AttachAdorner(flow);
                }
                else
                {
                    flow.SelectedItems.Remove(this);
                    // The handles, and the pins shown for a selected node, go with its selection.
                    Detach();
                }

                if (flow.CanSendSelectionChangedEvent)
                    flow.RaiseSelectionChanged(this);
            }
        }

        /// <summary>
        /// Determines whether the item can be selected
        /// </summary>
        [Category("Behavior")]
        [DefaultValue(true)]
        public bool IsSelectable
        {
            get { return isSelectable; }
            set { isSelectable = value; }
        }

        /// <summary>
        /// Determines whether the item is found by hit tests
        /// </summary>
        [Category("Behavior")]
        [DefaultValue(true)]
        public bool IsHitTestVisible
        {
            get { return isHitTestVisible; }
            set { isHitTestVisible = value; }
        }

        /// <summary>
        /// Position of the item in the stacking order of the control: 0 is the bottom. Setting it
        /// moves the item, and its visual, to that position; the items in between shift by one.
        /// </summary>
        [Browsable(false)]
        public int ZIndex
        {
            get { return AddFlow == null ? -1 : AddFlow.Items.IndexOf(this); }
            set
            {
                AddFlow flow = AddFlow;
                if (flow == null)
                    return;
                int oldIndex = flow.Items.IndexOf(this);
                int newIndex = Math.Max(0, Math.Min(value, flow.Items.Count - 1));
                if (oldIndex < 0 || oldIndex == newIndex)
                    return;

                if (flow.TaskManager.IsRecording)
                    flow.TaskManager.SubmitTask(new ItemZOrderTask(this));

                flow.Items.RemoveAt(oldIndex);
                flow.Items.Insert(newIndex, this);

                // The visual container keeps the items in the same order, except in virtualizing
                // mode, where it is rebuilt in Items order at the next measure.
                VisualCollection visuals = flow.Visual.Children;
                if (Visual != null && visuals.Contains(Visual))
                {
                    visuals.Remove(Visual);
                    visuals.Insert(Math.Min(newIndex, visuals.Count), Visual);
                }
                flow.InvalidateMeasure();
            }
        }

        /// <summary>
        /// Set when the item has to be drawn again at the next measure of the control
        /// </summary>
        internal bool NeedsRender
        {
            get { return needsRender; }
            set { needsRender = value; }
        }

        [Category("Appearance")]
        [DefaultValue(null)]
        public string Text
        {
            get { return text; }
            set
            {
                if (text != value)
                {
                    text = value;
                    Refresh();
                }
            }
        }

        [Category("Appearance")]
        [DefaultValue(null)]
        public object Tooltip
        {
            get { return tooltip; }
            set { tooltip = value; }
        }

        [Category("Appearance")]
        public Brush Stroke
        {
            get { return stroke; }
            set { stroke = value; Refresh(); }
        }

        [Category("Appearance")]
        public Brush Fill
        {
            get { return fill; }
            set { fill = value; Refresh(); }
        }

        [Category("Appearance")]
        public Brush Foreground
        {
            get { return foreground; }
            set { foreground = value; Refresh(); }
        }

        [Category("Appearance")]
        [DefaultValue(1d)]
        public double StrokeThickness
        {
            get { return strokeThickness; }
            set { strokeThickness = value; Refresh(); }
        }

        [Category("Appearance")]
        public DashStyle DashStyle
        {
            get { return dashStyle; }
            set { dashStyle = value; Refresh(); }
        }

        [Category("Appearance")]
        public FontFamily FontFamily
        {
            get { return fontFamily; }
            set { fontFamily = value; Refresh(); }
        }

        [Category("Appearance")]
        public double FontSize
        {
            get { return fontSize; }
            set { fontSize = value; Refresh(); }
        }

        [Category("Appearance")]
        public FontStyle FontStyle
        {
            get { return fontStyle; }
            set { fontStyle = value; Refresh(); }
        }

        [Category("Appearance")]
        public FontWeight FontWeight
        {
            get { return fontWeight; }
            set { fontWeight = value; Refresh(); }
        }

        [Category("Appearance")]
        public FontStretch FontStretch
        {
            get { return fontStretch; }
            set { fontStretch = value; Refresh(); }
        }

        [Category("Appearance")]
        [DefaultValue(false)]
        public bool FontUnderline
        {
            get { return fontUnderline; }
            set { fontUnderline = value; Refresh(); }
        }

        [Category("Appearance")]
        [DefaultValue(false)]
        public bool FontStrikethrough
        {
            get { return fontStrikethrough; }
            set { fontStrikethrough = value; Refresh(); }
        }

        #endregion

        #region Operations

        /// <summary>
        /// Marks the item to be drawn again; the control draws it at its next measure.
        /// </summary>
        public void Refresh()
        {
            NeedsRender = true;
            if (AddFlow != null)
                AddFlow.InvalidateMeasure();
        }

        /// <summary>
        /// Called before the item leaves its control: removes what the item has put on the
        /// control's adorner layer.
        /// </summary>
        internal void Detach()
        {
            AddFlow flow = AddFlow;
            if (flow == null)
                return;
            DetachAdorner(flow);
            if (flow.pinAdorner != null && flow.pinAdorner.Node == this)
                flow.HidePinAdorner();
        }

        /// <summary>
        /// Puts the selection handles of the item on the control's adorner layer.
        /// </summary>
        internal abstract void AttachAdorner(AddFlow flow);

        /// <summary>
        /// Takes the selection handles of the item off the control's adorner layer.
        /// </summary>
        internal abstract void DetachAdorner(AddFlow flow);

        /// <summary>
        /// Draws the item into its visual.
        /// </summary>
        internal abstract void Render();

        #endregion
    }
}
