using System;
using System.Windows;
using System.Windows.Media;
using System.Collections.Generic;
using System.ComponentModel;
using AddFlow.Internals;

namespace Norritia.WPF.Flow
{
    /// <summary>
    /// Represents a caption of the links.
    /// A caption is a restricted item which always rests bounded to links or nodes and not to the graph itself.
    /// The captions are used to display informations about links and nodes.
    /// </summary>
    public class Caption : ContentItem
    {
        internal Point AnchorPoint;
        private Item owner;
        private double rotationAngle;

        private DockStyle dock;
        private double anchorPositionOnLink = 0.5;

        /// <summary>
        /// Empty caption constructor.
        /// </summary>
        public Caption()
        {
            Copy(null);
        }

        /// <summary>
        /// Constructs a Caption by passing parameters of the caption, its owner and referencing the Flow to which it belongs, for use in the Flow.
        /// </summary>
        /// <param name="left">Returns/Sets the horizontal position of the upper-left corner of the caption, in pixels.</param>
        /// <param name="top">Returns/Sets the vertical position of the upper-left corner of the caption, in pixels.</param>
        /// <param name="width">Returns/Sets the width of the caption.</param>
        /// <param name="height">Returns/Sets the height of the caption.</param>
        /// <param name="text">Returns/Sets the text content of the caption.</param>
        /// <param name="owner">Returns/Sets the owner of the caption.</param>
        /// <param name="addflow">The Flow to which the caption belongs.</param>
        /// <exception cref="System.ArgumentException">Location or dimension is less than 0 (zero)</exception>
        public Caption(double left, double top, double width, double height, string text, Item owner, Flow.AddFlow addflow)
        {
            // Only negative values are rejected; a zero width or height is allowed.
            if (left < 0 || top < 0 || width < 0 || height < 0) throw new AddFlowException(Messages.OutOfArea);

            // The defaults come from the Flow's CaptionModel. When there is no Flow, the fixed
            // defaults from Copy are used.
            Copy(addflow==null?(Flow.Caption)null:addflow.CaptionModel); 
            Bounds = new Rect(left, top, width, height);
            Text = text;
            // The owner is set last, so that a caption on a link computes its anchor point from
            // the copied AnchorPositionOnLink.
            Owner = owner;   
        }

        /// <summary>
        /// Constructs a Caption by passing parameters of the caption, its owner and a reference for the a Caption for copying/cloning properties (default values are referenced from the Flow.CaptionModel node).
        /// </summary>
        /// <param name="left">Returns/Sets the horizontal position of the upper-left corner of the caption, in pixels.</param>
        /// <param name="top">Returns/Sets the vertical position of the upper-left corner of the caption, in pixels.</param>
        /// <param name="width">Returns/Sets the width of the caption.</param>
        /// <param name="height">Returns/Sets the height of the caption.</param>
        /// <param name="text">Returns/Sets the text content of the caption.</param>
        /// <param name="owner">Returns/Sets the owner item of the caption.</param>
        /// <param name="caption">Returns/Sets the reference for copying/cloning the properties of caption being created (default values are referenced from the Flow.CaptionModel node).</param>
        /// <exception cref="System.ArgumentException">Location or dimension is less than 0 (zero)</exception>
        public Caption(double left, double top, double width, double height, string text, Item owner, Caption caption)
        {
            if (left < 0 || top < 0 || width < 0 || height < 0) throw new AddFlowException(Messages.OutOfArea); 

            // A null caption falls back to the fixed defaults from Copy.
            Copy(caption);
            Bounds = new Rect(left, top, width, height);
            Text = text;
            Owner = owner;   
        }

        /// <summary>
        /// Returns/sets the reference of the owner item of this caption
        /// </summary>
        [DefaultValue(null), Category("Data"), Description("Returns/sets the reference of the owner item of this caption"), Browsable(false)]
        public Item Owner
        {
            get { return owner;}
            set
            {
                Item v = value;

                if (v != owner)
                {
                    // Avoid a caption owning itself
                    if (v is Caption)
                    {
                        // A caption cannot be its own owner. Longer chains of captions owning each
                        // other are not checked here.
                        if ((v as Caption) == this) throw new AddFlowException(Messages.CaptionOwnership);
                    }

                    if (AddFlow != null)
                    {
                        // The previous owner is recorded before any change is made, so undoing
                        // restores the caption to its earlier owner.
                        if (AddFlow.TaskManager.IsRecording)
                            AddFlow.TaskManager.SubmitTask(new CaptionOwnerTask(this, owner));            

                        // Removing caption from item owner collection
                        if (owner != null) owner.Captions.Remove(this);

                        owner = v;

                        // Adding caption to item owner collection
                        if (owner != null) 
                        {
                            owner.Captions.Add(this);

                            // Rearrange the captions of the owner ContentItem
                            if (Owner is ContentItem) (Owner as ContentItem).ArrangeCaptions();
                            else if (Owner is Link) AnchorPoint = (Owner as Link).GetPointAtFraction(AnchorPositionOnLink);
                        }
                    }
                    else owner = v;
                }
            }
        }
        
        /// <summary>
        /// Returns/sets the position of the caption in the Flow.
        /// </summary>
        [Category("Layout")]
        public override Point Location
        {
            get
            {
                return Bounds.Location;
            }
            set
            {
                Rect r = Bounds;

                if (r.Location != value)
                {
                    // Negative coordinates are rejected, because the graph area starts at the
                    // origin.
                    if (value.X < 0 || value.Y < 0) throw new AddFlowException(Messages.OutOfArea);

                    Rect oldBounds = Bounds;
                    Rect oldRect = oldBounds;
                    // Rect is a value type, so only this local copy is changed; the old position
                    // stays in oldRect for the undo task.
                    oldBounds.Location = value;
                    
                    Bounds = oldBounds;

                    if (AddFlow != null)
                    {
                        bool transaction = false;
                        TaskManager tm=AddFlow.TaskManager;

                        // If an action is already open, the layout task joins it. Otherwise an
                        // item-layout action is opened here, and the EndAction below closes it.
                        if (tm.IsRecording)
                        {
                            transaction = tm.IsActionStarted();
                            if (!transaction) tm.StartAction(Action.ItemLayout);
                        }

                        if (tm.IsRecording)
                            tm.SubmitTask(new CaptionLayoutTask(this, oldRect));

                        Refresh();
                        if (IsSelected && adorner != null) adorner.Reposition(AddFlow);

                        // This is the distance moved. For example, moving from x = 100 to x = 130
                        // gives offset_x = 30; if the right edge then lies beyond GraphRect, the
                        // graph area grows. A move left or up may instead free space, which
                        // triggers a recalculation of the graph bounds.
                        double offset_x = Bounds.Left - oldRect.Left;
                        double offset_y = Bounds.Top - oldRect.Top;
                        if ((offset_x > 0 && Bounds.Right > AddFlow.GraphRect.Right) ||
                            (offset_y > 0 && Bounds.Bottom > AddFlow.GraphRect.Bottom))
                            AddFlow.ExpandGraphBounds(this, true, true); //new width or height needed
                        else if ((offset_x <= 0 && Bounds.Right - offset_x >= AddFlow.GraphRect.Right) ||
                                 (offset_y <= 0 && Bounds.Bottom - offset_y >= AddFlow.GraphRect.Bottom))
                            AddFlow.RefreshGraphBounds(); //less width or height needed

                        if (tm.IsRecording && !transaction) tm.EndAction();
                    }
                }
            }
        }

        /// <summary>
        /// Returns/sets the width and the height of the caption.
        /// </summary>
        [Category("Layout")]
        public override Size Size
        {
            get
            {
                return Bounds.Size;
            }
            set
            {
                Rect r = Bounds;

                if (r.Size != value)
                {
                    // Negative sizes are rejected; a size of zero is allowed.
                    if (value.Width < 0 || value.Height < 0) throw new AddFlowException(Messages.OutOfArea);
        
                    Rect oldBounds = Bounds;
                    Rect oldRect = oldBounds;
                    oldBounds.Size = value;

                    Bounds = oldBounds;

                    // Unlike Location, no transaction is opened here, so the layout task joins
                    // whatever transaction is already open.
                    if (AddFlow!=null)
                    {

                        if (AddFlow.TaskManager.IsRecording)
                            AddFlow.TaskManager.SubmitTask(new CaptionLayoutTask(this, oldRect));

                        Refresh();
                        if (IsSelected && adorner != null) adorner.Reposition(AddFlow);
                    
                        // A change of size leaves Left and Top the same, so both offsets are
                        // always 0 here. Only the "less width or height needed" branch can run,
                        // and it runs when the right or bottom edge reaches GraphRect.
                        double offset_x = Bounds.Left-oldRect.Left;
                        double offset_y = Bounds.Top - oldRect.Top;
                        if ((offset_x>0 && Bounds.Right>AddFlow.GraphRect.Right) ||
                            (offset_y>0 && Bounds.Bottom> AddFlow.GraphRect.Bottom))
                            AddFlow.ExpandGraphBounds(this, true, true);//new width or height needed
                        else if ((offset_x<=0 && Bounds.Right-offset_x>= AddFlow.GraphRect.Right) ||
                                 (offset_y<=0 && Bounds.Bottom - offset_y >= AddFlow.GraphRect.Bottom))
                            AddFlow.RefreshGraphBounds();//less width or height needed

                    }
                }
            }
        }

        /// <summary>
        /// Returns/sets the rotation angle of the caption in the Flow, on degrees.
        /// </summary>
        public override double RotationAngle
        {
            get
            {
                return rotationAngle;
            }
            set
            {
                if (rotationAngle != value)
                {
                    double oldRotationAngle = rotationAngle;
                    rotationAngle = value;
                    if (AddFlow!=null)
                    {
                        // Every rotation opens its own transaction using the node-rotate action,
                        // and it is closed after the refresh.
                        AddFlow.TaskManager.StartAction(Action.NodeRotate);

                        if (AddFlow.TaskManager.IsRecording)
                            AddFlow.TaskManager.SubmitTask(new CaptionRotateTask(this,oldRotationAngle));

                        Refresh();
                        if (IsSelected && adorner != null) adorner.Reposition(AddFlow);

                        AddFlow.TaskManager.EndAction();
                    }

                
                }
            }
        }

        /// <summary>
        /// Returns/sets the dock style of the caption
        /// </summary>
        [Category("Appearance"), Description("Returns/sets the dock style of the caption")]
        public DockStyle Dock
        {
            get
            {
                return dock;
            }
            set
            {
                if (dock != value)
                {
                    dock = value;
                    // Changing Dock rearranges the captions only when the owner is a ContentItem.
                    // For a caption on a link, only the stored value changes.
                    if (AddFlow!=null && Owner is ContentItem) (Owner as ContentItem).ArrangeCaptions();
                }
            }
        }

        /// <summary>
        /// Returns/sets a value which defines the position of the caption near the link
        /// </summary>
        [DefaultValue(0.5), Description("Returns/sets a value which defines the position of the caption near the link"), Category("Appearance")]
        public double AnchorPositionOnLink
        {
            // This is the fraction of the link's length where the caption is anchored; the default
            // is 0.5, the midpoint.
            get
            {
                return anchorPositionOnLink;
            }
            set
            {
                if (anchorPositionOnLink != value)
                {
                    anchorPositionOnLink = value;
                    // The anchor is recalculated only while the caption is attached to a Flow and
                    // owned by a link. Otherwise the fraction is stored and applied when the owner
                    // is next set.
                    if (AddFlow!=null)
                    {
                        if(Owner is Link)
                            AnchorPoint = (Owner as Link).GetPointAtFraction(AnchorPositionOnLink);
                    }
                }
            }
        }

        /// <summary>
        /// Copies appearance, behaviour flags and layout from a source caption, or applies fixed
        /// defaults when the source is null. The owner is never copied, and the caption list always
        /// starts out as a new empty list, so sub-captions of the source are not shared.
        /// </summary>
        void Copy(Caption source)
        {
            if (source != null)
            {
                Bounds = source.Bounds;
                // The geometry is cloned so that later transforms applied to this caption do not
                // change the source caption's geometry.
                Geometry = source.Geometry==null?null:source.Geometry.Clone();
                Fill = source.Fill;
                Stroke = source.Stroke;
                StrokeThickness = source.StrokeThickness;
                DashStyle = source.DashStyle;
                Foreground = source.Foreground;
                FontFamily = source.FontFamily;
                FontSize = source.FontSize;
                FontStyle = source.FontStyle;
                FontStretch = source.FontStretch;
                FontWeight = source.FontWeight;
                FontUnderline = source.FontUnderline;
                FontStrikethrough = source.FontStrikethrough;
                TextTrimming = source.TextTrimming;
                TextPosition = source.TextPosition;
                TextMargin = source.TextMargin;
                ImagePosition = source.ImagePosition;
                ImageMargin = source.ImageMargin;
                Text = source.Text;
                Dock = source.Dock;
                AnchorPositionOnLink = source.AnchorPositionOnLink;
                TextPosition = source.TextPosition;
                ImagePosition = source.ImagePosition;
                TextMargin = source.TextMargin;
                ImageMargin = source.ImageMargin;
                IsHitTestVisible = source.IsHitTestVisible;                
                IsSelectable = source.IsSelectable;
                IsEditable = source.IsEditable;
                IsXMoveable = source.IsXMoveable;
                IsYMoveable = source.IsYMoveable;
                IsXSizeable = source.IsXSizeable;
                IsYSizeable = source.IsYSizeable;
                IsRotatable = source.IsRotatable;
                IsClipContent = source.IsClipContent;
                IsImageSizeFitContentArea = source.IsImageSizeFitContentArea;
                Text = source.Text;
                Tooltip = source.Tooltip;
                Captions = new List<Caption>();


            }
            else
            {
                Bounds = new Rect(0, 0, 0, 0);
                TextPosition = TextPosition.CenterMiddle;
                ImagePosition = ImagePosition.CenterMiddle;
                TextMargin = new Thickness(0, 0, 0, 0);
                ImageMargin = new Thickness(0, 0, 0, 0);
                Stroke = Brushes.Black;
                StrokeThickness = 1;
                IsSelectable = true;
                IsXMoveable = true;
                IsYMoveable = true;
                IsXSizeable = true;
                IsYSizeable = true;
                IsRotatable = true;
                IsEditable = true;
                IsClipContent = true;
                IsImageSizeFitContentArea = false;
                Text = null;
                Tooltip = null;
                Image = null;
                Dock = DockStyle.None;
                AnchorPositionOnLink = 0.5;
                TextPosition = TextPosition.CenterMiddle;
                ImagePosition = ImagePosition.CenterMiddle;
                TextMargin = new Thickness(0, 0, 0, 0);
                ImageMargin = new Thickness(0, 0, 0, 0);
                IsHitTestVisible = true;                
                Captions = new List<Caption>();


            }

    
        }

        /// <summary>
        /// Returns a transformed clone of g fitted to the rectangle r; g itself is never modified.
        /// </summary>
        internal override Geometry CreateContentGeometry(Geometry g, Rect r)
        {
            // With no geometry, a 1 by 1 unit rectangle is used, so the scale below maps it
            // directly onto r. For example, r = (10, 20, 80, 30) scales it by 80 and 30 and then
            // moves it to (10, 20).
            Geometry g2 = g != null ? g.Clone() : new RectangleGeometry(new Rect(0,0,1,1));

            TransformGroup tg = new TransformGroup();
            // The scale is built from the geometry's own bounds, so any shape is stretched to fill
            // r. A geometry whose width or height is zero gives an infinite or NaN scale factor.
            tg.Children.Add(new ScaleTransform(r.Width / g2.Bounds.Width, r.Height / g2.Bounds.Height));
            tg.Children.Add(new TranslateTransform(r.Left, r.Top));
            // The geometry's existing transform is added last in the group, so it is applied after
            // the fit to r has already been done.
            tg.Children.Add(g2.Transform);
            g2.Transform = tg;

            return g2;
        }
    }
}
