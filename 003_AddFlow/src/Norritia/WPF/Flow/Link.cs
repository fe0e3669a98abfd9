/*
 * Keeps a connector between two nodes as an ordered list of points, fits that list to the link's
 * line style, pins and connection modes, and draws it into a DrawingVisual. End, pin and style
 * setters and the public point editors submit a task to the owning AddFlow's TaskManager while it
 * is recording. They then repeat much of one fix-up order: style-specific alignment, snapping of
 * computed ends to node outlines, bounds update, Refresh and adorner rebuild. RerouteLink
 * regenerates the whole list for the current style, while SetPointAt, MovePointAt and
 * PropagatePointMove keep axis-aligned routes straight during edits. Render, through
 * CalcOrgPathGeometry, reads SegmentCrossings, which this class never assigns, to draw jump arcs.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using AddFlow.Internals;
using System.Windows.Documents;
using System.Collections.Generic;
using System.ComponentModel;

namespace Norritia.WPF.Flow
{
    /// <summary>
    /// The rest of the class assumes Points[0] is the origin end and the last point is the
    /// destination end. Render, CollapseDuplicatePoints and the snapping methods index Points[1] or
    /// Points[Count - 2] without checks, so a drawn link needs at least two points. The Bezier and
    /// Database code reads Points[3], so those styles need four. Org and Dst must both be set
    /// before any method that reads their Pins, Bounds or connection modes runs.
    /// </summary>
    public class Link : Item
    {
        /// <summary>
        /// Horizontal distance that CreateDatabasePoints places between each end point and its
        /// neighbouring inner point, before that inner X is clamped at zero.
        /// </summary>
        const double CST = 27;
        /// <summary>
        /// Origin pin index. A value of -1, or any value outside Org.Pins, means no pin, and
        /// GetOrgPin reports null for it. ReattachOrg resets an out-of-range value to 0 when the
        /// new origin has pins.
        /// </summary>
        private int m_intPinOrgIndex = -1;
        /// <summary>
        /// Same rules for the destination pin, with ReattachDst doing the reset.
        /// </summary>
        private int m_intPinDstIndex = -1;
        /// <summary>
        /// One list of LinkSegmentPoint crossings per segment of the collapsed point list.
        /// GetPathForLinkJumps indexes it by the segment number of the array built by
        /// CollapseDuplicatePoints, so it needs an entry for each collapsed segment. While it is
        /// null, CalcOrgPathGeometry never takes the jump path.
        /// </summary>
        internal List<LinkSegmentPoint>[] SegmentCrossings;
        internal bool IsLayoutDirty;
        internal bool IsDeferredRemoval;
        /// <summary>
        /// Non-null while this link's adorner sits in the adorner layer. AttachAdorner creates one
        /// only when this is null, and DetachAdorner clears it only after removing it from a layer
        /// it actually found.
        /// </summary>
        internal LinkAdorner LinkAdorner;
        /// <summary>
        /// Backing fields for the ends. The setters write them directly when there is no owning
        /// AddFlow, without touching either node's Links; ReattachOrg and ReattachDst update Links
        /// as well. SwapEnds also writes them directly.
        /// </summary>
        Node m_Org;
        Node m_Dst;
        bool m_IsOrientedText = false;
        LineStyle m_lineStyle;
        double m_RoundedCornerSize = 0;
        double m_JumpSize = 3;
        TextPlacementMode m_TextPlacementMode = TextPlacementMode.MiddleLine;
        BackMode m_BackMode = BackMode.Transparent;
        Geometry m_ArrowGeometryDst;
        Geometry m_ArrowGeometryOrg;
        Geometry m_ArrowGeometryMid;
        /// <summary>
        /// Backing list of route points. CreateOrthogonalPoints and BuildAnchoredPoints replace the
        /// whole collection, whereas the other builders clear and refill the existing one.
        /// </summary>
        PointCollection m_Points;
        bool m_IsStretchable = false;
        bool m_AdjustDst = false;
        bool m_AdjustOrg = false;
        /// <summary>
        /// Whether the first segment of an Orthogonal route runs horizontally.
        /// CreateOrthogonalPoints derives it from whether the first two points share a Y.
        /// RouteOrthogonal and PropagatePointMove combine it with the parity of the point count to
        /// know each segment's axis.
        /// </summary>
        bool m_blnFirstSegmentHorizontal;
        /// <summary>
        /// Margin handed to OrthogonalRouter.CalculatePoints. CopyFrom(null) sets it to 30, and
        /// CopyFrom with a template copies the template's value.
        /// </summary>
        double m_OrthoMargin;
        /// <summary>
        /// Starts from the defaults of CopyFrom(null): Polyline style, an empty point list and no
        /// ends. Org and Dst must therefore be assigned before the link is routed or drawn.
        /// </summary>
        public Link()
        {
            CopyFrom(null);
        }
        /// <summary>
        /// Copies the template's settings, or the defaults when it is null, before setting text and
        /// ends, so the template cannot overwrite them. Org is assigned before Dst; both go through
        /// the setters, which reattach only when an AddFlow is already set. The -1 pin assignments
        /// leave the fields unchanged: they already hold -1, and the setters return early on an
        /// equal value.
        /// </summary>
        public Link(Node org, Node dst, string text, Link link)
        {
            CopyFrom(link);
            Text = text;
            Org = org;
            Dst = dst;
            PinOrgIndex = -1;
            PinDstIndex = -1;
        }
        /// <summary>
        /// Same sequence with explicit pins. The pin setters run after both ends are set because
        /// they read Org.Pins and Dst.Pins. An index outside the node's pins is stored but records
        /// no task and moves no point. With the empty list left by CopyFrom(null), no point is
        /// moved either.
        /// </summary>
        public Link(Node org, Node dst, int pinOrgIndex, int pinDstIndex, string text, Link link)
        {
            CopyFrom(link);
            Text = text;
            Org = org;
            Dst = dst;
            PinOrgIndex = pinOrgIndex;
            PinDstIndex = pinDstIndex;
        }
        /// <summary>
        /// Uses the AddFlow's LinkModel as the template, or the defaults for a null AddFlow; here
        /// the argument is read only for that template.
        /// </summary>
        public Link(Node org, Node dst, string text, AddFlow addflow)
        {
            CopyFrom(addflow == null ? null : addflow.LinkModel);
            Text = text;
            Org = org;
            Dst = dst;
            PinOrgIndex = -1;
            PinDstIndex = -1;
        }
        /// <summary>
        /// As the previous constructor, with explicit pin indices applied after both ends are set.
        /// </summary>
        public Link(Node org, Node dst, int pinOrgIndex, int pinDstIndex, string text, AddFlow addflow)
        {
            CopyFrom(addflow == null ? null : addflow.LinkModel);
            Text = text;
            Org = org;
            Dst = dst;
            PinOrgIndex = pinOrgIndex;
            PinDstIndex = pinDstIndex;
        }
        /// <summary>
        /// Returns/sets the reference of the origin node of the link
        /// </summary>
        [DefaultValue(null)]
        [Category("Data")]
        [Browsable(false)]
        [Description("Returns/sets the reference of the origin node of the link")]
        public Node Org
        {
            get { return m_Org; }
            set
            {
                // Assigning the current origin does nothing: no task is recorded and no reroute
                // happens.
                if (value != m_Org)
                {
                    // With no owning AddFlow only the field changes. Otherwise the task is
                    // submitted before ReattachOrg runs, so it receives the old origin while m_Org
                    // still holds it.
                    if (AddFlow != null)
                    {
                        if (AddFlow.TaskManager.IsRecording)
                        {
                            AddFlow.TaskManager.SubmitTask(new LinkOrgChangeTask(this, m_Org));
                        }
                        ReattachOrg(value);
                    }
                    else m_Org = value;
                }
            }
        }
        /// <summary>
        /// Moves the link from the old origin's Links to the new one, then rebuilds the route in
        /// the order used throughout the class: pin normalisation, style alignment, end snapping,
        /// bounds, Refresh and adorner. The old origin is dereferenced first, so it must not be
        /// null.
        /// </summary>
        internal void ReattachOrg(Node newOrg)
        {
            bool RemovedFromOldOrg = m_Org.Links.Remove(this);
            m_Org = newOrg;
            m_Org.Links.Add(this);
            // When the link becomes a loop that has only two points, RerouteLink replaces that
            // segment from a node to itself. For Polyline and Spline, CreateStraightPoints then
            // builds four points that leave the node and come back; Bezier builds its own
            // four-point loop.
            if (IsLoop)
            {
                if (Points.Count == 2) RerouteLink();
            }
            if (Org.Pins != null)
            {
                // Writes the field rather than the property, so the change records no task and
                // does not move Points[0]. Example: an index of 5, or -1, on a new origin with
                // three pins becomes 0. An origin without pins keeps whatever index was there.
                if (m_intPinOrgIndex < 0 || m_intPinOrgIndex >= Org.Pins.Count)
                {
                    m_intPinOrgIndex = 0;
                }
            }

            Refresh();
            // Only one alignment step runs, chosen by style. HV-family routes get their second and
            // second-to-last points realigned with the ends. Orthogonal routes are re-pinned and
            // realigned. Database routes get their inner points levelled with the ends. Polyline,
            // Spline and Bezier skip this step.
            if (IsHVStyle)
            {
                AdjustOrthoEnds();
            }
            else if (LineStyle == LineStyle.Orthogonal)
            {
                RouteOrthogonal();
            }
            else if (LineStyle == LineStyle.Database)
            {
                AlignDatabaseEnds();
            }
            // Ends computed from the node shape, rather than stored, are recomputed on the node's
            // outline. This runs after alignment, so the snap aims at the neighbouring point as it
            // stands after alignment.
            if (NoDefaultOrgConnectionPoint)
            {
                SnapOrgToBounds();
            }
            if (NoDefaultDstConnectionPoint)
            {
                SnapDstToBounds();
            }
            // Bounds must reflect the final points, so this runs after every point change above.
            UpdateBounds();
            Refresh();
            // DetachAdorner must come first because AttachAdorner does nothing while LinkAdorner
            // is set; together the two calls build a fresh adorner from the current points.
            if (IsSelected)
            {
                DetachAdorner(AddFlow);
                AttachAdorner(AddFlow);
            }
        }
        /// <summary>
        /// Returns/sets the reference of the destination node of the link
        /// </summary>
        [DefaultValue(null)]
        [Category("Data")]
        [Browsable(false)]
        [Description("Returns/sets the reference of the destination node of the link")]
        public Node Dst
        {
            get
            {
                return m_Dst;
            }
            set
            {
                // Same early return as the origin setter when the destination is unchanged.
                if (value != m_Dst)
                {
                    // Mirror of the origin setter. Without an AddFlow only m_Dst changes;
                    // otherwise the old destination is recorded before ReattachDst runs.
                    if (AddFlow != null)
                    {
                        if (AddFlow.TaskManager.IsRecording)
                        {
                            AddFlow.TaskManager.SubmitTask(new LinkDstChangeTask(this, m_Dst));
                        }
                        ReattachDst(value);
                    }
                    else m_Dst = value;
                }
            }
        }
        /// <summary>
        /// Mirror of ReattachOrg for the destination end, with the same order of steps. The old
        /// destination is dereferenced first, so it must not be null.
        /// </summary>
        internal void ReattachDst(Node newDst)
        {
            bool RemovedFromOldOrg = m_Dst.Links.Remove(this);
            m_Dst = newDst;
            m_Dst.Links.Add(this);
            if (IsLoop)
            {
                if (Points.Count == 2) RerouteLink();
            }
            // An out-of-range destination pin index, -1 included, becomes 0 when the new
            // destination has pins. It is written to the field, so no task is recorded and the
            // last point is not moved here.
            if (Dst.Pins != null)
            {
                if (m_intPinDstIndex < 0 || m_intPinDstIndex >= Dst.Pins.Count)
                {
                    m_intPinDstIndex = 0;
                }
            }
            Refresh();
            // Same single style-specific alignment step as in ReattachOrg.
            if (IsHVStyle)
            {
                AdjustOrthoEnds();
            }
            else if (LineStyle == LineStyle.Orthogonal)
            {
                RouteOrthogonal();
            }
            else if (LineStyle == LineStyle.Database)
            {
                AlignDatabaseEnds();
            }
            // Both ends are resnapped, not only the destination. With two points, SnapOrgToBounds
            // aims at the destination end or centre, which this change can move.
            if (NoDefaultOrgConnectionPoint)
            {
                SnapOrgToBounds();
            }
            if (NoDefaultDstConnectionPoint)
            {
                SnapDstToBounds();
            }
            UpdateBounds();
            Refresh();
            if (IsSelected)
            {
                DetachAdorner(AddFlow);
                AttachAdorner(AddFlow);
            }
        }
        /// <summary>
        /// Neither accessor validates or refreshes anything. Assigning a new collection leaves
        /// bounds, captions and the visual unchanged until one of the fix-up methods runs.
        /// </summary>
        public PointCollection Points
        {
            get { return m_Points; }
            set { m_Points = value; }
        }
        /// <summary>
        /// Returns/sets the index of the origin pin
        /// </summary>
        [Description("Returns/sets the index of the destination pin")]
        [Browsable(true)]
        [DefaultValue(-1)]
        [Category("Data")]
        public int PinOrgIndex
        {
            get { return m_intPinOrgIndex; }
            set
            {
                // The new value is stored before any validation. An index that does not fit
                // Org.Pins is kept, but it records no task and moves nothing, and GetOrgPin
                // returns null for it. Example: with two pins, setting 3 leaves PinOrgIndex at 3
                // and Points[0] where it was.
                if (m_intPinOrgIndex != value)
                {
                    int Old = m_intPinOrgIndex;
                    m_intPinOrgIndex = value;
                    // Org must be set whenever the value changes, because Org.Pins is read here.
                    if (Org.Pins != null && m_intPinOrgIndex >= 0)
                    {
                        if (m_intPinOrgIndex < Org.Pins.Count)
                        {
                            if (AddFlow != null)
                            {
                                // The task receives Old, the index captured before the field was
                                // overwritten.
                                if (AddFlow.TaskManager.IsRecording)
                                {
                                    AddFlow.TaskManager.SubmitTask(new LinkPinOrgIndexTask(this, Old));
                                }
                            }
                            if (Points != null)
                            {
                                // With an empty list there is nothing to move, which is the state
                                // right after CopyFrom(null).
                                if (Points.Count > 0)
                                {
                                    // The origin end moves to the pin location that
                                    // AddFlow.GetPinPoint computes. The steps that follow repeat
                                    // the reattach fix-up so the route and the handles follow the
                                    // pin.
                                    Points[0] = AddFlow.GetPinPoint(Org, m_intPinOrgIndex);

                                    if (IsHVStyle)
                                    {
                                        AdjustOrthoEnds();
                                    }
                                    else if (LineStyle == LineStyle.Orthogonal)
                                    {
                                        RouteOrthogonal();
                                    }
                                    else if (LineStyle == LineStyle.Database)
                                    {
                                        AlignDatabaseEnds();
                                    }
                                    if (NoDefaultOrgConnectionPoint) SnapOrgToBounds();
                                    if (NoDefaultDstConnectionPoint) SnapDstToBounds();
                                    UpdateBounds();
                                    Refresh();
                                    if (IsSelected)
                                    {
                                        DetachAdorner(AddFlow);
                                        AttachAdorner(AddFlow);
                                    }
                                }
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Returns/sets the index of the destination pin
        /// </summary>
        [Browsable(true)]
        [Description("Returns/sets the index of the destination pin")]
        [DefaultValue(-1)]
        [Category("Data")]
        public int PinDstIndex
        {
            get { return m_intPinDstIndex; }
            set
            {
                if (m_intPinDstIndex != value)
                {
                    int Old = m_intPinDstIndex;
                    // Same store-then-validate rule as PinOrgIndex, checked against Dst.Pins. An
                    // out-of-range value is kept but moves nothing.
                    m_intPinDstIndex = value;
                    if (Dst.Pins != null && m_intPinDstIndex >= 0)
                    {
                        if (m_intPinDstIndex < Dst.Pins.Count)
                        {
                            if (AddFlow != null)
                            {
                                if (AddFlow.TaskManager.IsRecording)
                                {
                                    AddFlow.TaskManager.SubmitTask(new LinkPinDstIndexTask(this, Old));
                                }
                            }
                            if (Points != null)
                            {
                                if (Points.Count > 0)
                                {
                                    // The destination end is always the last point, whatever the
                                    // route's length, and it takes the pin's location.
                                    Points[Points.Count - 1] = AddFlow.GetPinPoint(Dst, m_intPinDstIndex);
                                    if (IsHVStyle)
                                    {
                                        AdjustOrthoEnds();
                                    }
                                    else if (LineStyle == LineStyle.Orthogonal)
                                    {
                                        RouteOrthogonal();
                                    }
                                    else if (LineStyle == LineStyle.Database)
                                    {
                                        AlignDatabaseEnds();
                                    }
                                    if (NoDefaultOrgConnectionPoint) SnapOrgToBounds();
                                    if (NoDefaultDstConnectionPoint) SnapDstToBounds();
                                    UpdateBounds();
                                    Refresh();
                                    if (IsSelected)
                                    {
                                        DetachAdorner(AddFlow);
                                        AttachAdorner(AddFlow);
                                    }
                                }
                            }
                        }
                    }
                }
            }

        }
        /// <summary>
        /// Determines whether the link is stretchable or not.
        /// </summary>
        [Category("Behavior")]
        [DefaultValue(true)]
        [Description("Determines whether the link is stretchable or not.")]
        public bool IsStretchable
        {
            get { return m_IsStretchable; }
            set { m_IsStretchable = value; }
        }
        /// <summary>
        /// Determines whether the link text can be drawn in the same direction as the link itself
        /// </summary>
        [DefaultValue(false)]
        [Category("Appearance")]
        [Description("Determines whether the link text can be drawn in the same direction as the link itself")]
        public bool IsOrientedText
        {
            get { return m_IsOrientedText; }
            set
            {
                // Only a real change triggers Refresh. Render uses this flag to rotate the text by
                // GetRotation around the text anchor.
                if (m_IsOrientedText != value)
                {
                    m_IsOrientedText = value;
                    Refresh();
                }
            }
        }
        /// <summary>
        /// Determines whether it is possible to adjust the position of the last point of the link
        /// </summary>
        [Category("Behavior")]
        [DefaultValue(false)]
        [Description("Determines whether it is possible to adjust the position of the last point of the link")]
        public bool IsAdjustDst
        {
            // Read by NoDefaultDstConnectionPoint. When the destination's InConnectionMode is
            // LinkDecision, false makes the destination end computed from the node's outline,
            // while true keeps the stored point.
            get { return m_AdjustDst; }
            set { m_AdjustDst = value; }
        }
        /// <summary>
        /// Determines whether it is possible to adjust the position of the first point of the link
        /// </summary>
        [Category("Behavior")]
        [DefaultValue(false)]
        [Description("Determines whether it is possible to adjust the position of the first point of the link")]
        public bool IsAdjustOrg
        {
            // Origin counterpart, read by NoDefaultOrgConnectionPoint together with the origin's
            // OutConnectionMode.
            get { return m_AdjustOrg; }
            set { m_AdjustOrg = value; }
        }
        /// <summary>
        /// Returns/sets the style of the line.
        /// </summary>
        [Category("Appearance")]
        [DefaultValue(LineStyle.Polyline)]
        [Description("Returns/sets the style of the line.")]
        public LineStyle LineStyle
        {
            get { return m_lineStyle; }
            set
            {
                if (m_lineStyle != value)
                {
                    // Captured before the field changes so the submitted task receives the
                    // previous style.
                    LineStyle oldValue = m_lineStyle;
                    m_lineStyle = value;
                    // Without an owning AddFlow only the field changes, and the points are left as
                    // they are.
                    if (AddFlow != null)
                    {
                        if (AddFlow.TaskManager.IsRecording)
                        {
                            AddFlow.TaskManager.SubmitTask(new LinkStyleTask(this, oldValue));
                        }
                        // HV styles always get a new point array sized for the style, from three
                        // points for HV and VH up to eight for HVHVHVH and VHVHVHV. Bezier,
                        // Database and Orthogonal keep a list of exactly four points and reroute
                        // any other. Polyline and Spline keep the list untouched. Example: a
                        // two-point polyline switched to Bezier gets four points from
                        // CreateBezierPoints, while a four-point polyline switched to Orthogonal
                        // keeps its four points.
                        if (IsHVStyle)
                        {
                            BuildAnchoredPoints();
                        }
                        else if (LineStyle == LineStyle.Bezier || LineStyle == LineStyle.Database || LineStyle == LineStyle.Orthogonal)
                        {
                            if (m_Points.Count != 4) RerouteLink();
                        }
                        Refresh();
                        if (IsSelected)
                        {
                            DetachAdorner(AddFlow);
                            AttachAdorner(AddFlow);
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Returns/sets the size of the rounded corners of the link segments.
        /// </summary>
        [Category("Behavior")]
        [DefaultValue(0d)]
        [Description("Returns/sets the size of the rounded corners of the link segments.")]
        public double RoundedCornerSize
        {
            get { return m_RoundedCornerSize; }
            set
            {
                // Used only by the polyline-type paths. CalcOrgPathGeometry rounds corners when
                // this is above zero and there are more than two points, and GetPathForLinkJumps
                // applies the same rule to the collapsed points.
                if (m_RoundedCornerSize != value)
                {
                    m_RoundedCornerSize = value;
                    Refresh();
                }
            }
        }
        /// <summary>
        /// Returns/sets the size of the jumps at the intersection of links.
        /// </summary>
        [Category("Behavior")]
        [DefaultValue(3d)]
        [Description("Returns/sets the size of the jumps at the intersection of links.")]
        public double JumpSize
        {
            get { return m_JumpSize; }
            set
            {
                // Serves as the radius of each jump arc and as the distance cut out of the line on
                // either side of a crossing. It is also the tolerance under which two neighbouring
                // crossings share one jump.
                if (m_JumpSize != value)
                {
                    m_JumpSize = value;
                    Refresh();
                }
            }
        }
        /// <summary>
        /// Returns/sets the TextPlacementMode style of the text of the link.
        /// </summary>
        [Category("Appearance")]
        [DefaultValue(TextPlacementMode.MiddleLine)]
        [Description("Returns/sets the TextPlacementMode style of the text of the link.")]
        public TextPlacementMode TextPlacementMode
        {
            get { return m_TextPlacementMode; }
            set
            {
                // MiddleLine places the text at the midpoint of the central segment of Points. Any
                // other value places it at half the length of the drawn path, measured on the
                // rendered geometry.
                if (m_TextPlacementMode != value)
                {
                    m_TextPlacementMode = value;
                    Refresh();
                }
            }
        }
        /// <summary>
        /// Returns/sets whether the text of the link is drawn over a white box.
        /// </summary>
        [Category("Appearance")]
        [DefaultValue(BackMode.Transparent)]
        [Description("Returns/sets whether the text of the link is drawn over a white box.")]
        public BackMode BackMode
        {
            get { return m_BackMode; }
            set
            {
                // Opaque draws a white box the size of the text, centred on the anchor.
                // Transparent draws no box and puts the text's top edge on the anchor.
                if (m_BackMode != value)
                {
                    m_BackMode = value;
                    Refresh();
                }
            }
        }
        /// <summary>
        /// Returns/sets the geometry of the link destination arrow head.
        /// </summary>
        [Category("Appearance")]
        [DefaultValue(null)]
        [Description("Returns/sets the geometry of the link destination arrow head.")]
        public Geometry ArrowGeometryDst
        {
            get { return m_ArrowGeometryDst; }
            set
            {
                // The comparison is by reference, so assigning an equal but distinct Geometry
                // still triggers Refresh. TransformArrow clones the geometry before applying its
                // transform, so drawing leaves the assigned object unchanged.
                if (m_ArrowGeometryDst != value)
                {
                    m_ArrowGeometryDst = value;
                    Refresh();
                }
            }
        }
        /// <summary>
        /// Returns/sets the geometry of the link origin arrow head.
        /// </summary>
        [Category("Appearance")]
        [DefaultValue(null)]
        [Description("Returns/sets the geometry of the link origin arrow head.")]
        public Geometry ArrowGeometryOrg
        {
            get { return m_ArrowGeometryOrg; }
            set
            {
                if (m_ArrowGeometryOrg != value)
                {
                    m_ArrowGeometryOrg = value;
                    Refresh();
                }
            }
        }
        /// <summary>
        /// Returns/sets the geometry of the arrow placed at the middle of each segment of the link
        /// </summary>
        [Category("Appearance")]
        [DefaultValue(null)]
        [Description("Returns/sets the geometry of the arrow placed at the middle of each segment of the link")]
        public Geometry ArrowGeometryMid
        {
            get { return m_ArrowGeometryMid; }
            set
            {
                // Drawn once per segment, pointing at the segment's midpoint, and only for styles
                // other than Bezier and Spline.
                if (m_ArrowGeometryMid != value)
                {
                    m_ArrowGeometryMid = value;
                    Refresh();
                }
            }
        }
        /// <summary>
        /// True when the origin end is computed rather than kept: the node has no pins, and it
        /// either connects at its Center or uses LinkDecision while IsAdjustOrg is false. Callers
        /// then use the node's bounds centre as the origin reference and snap Points[0] to the
        /// outline. Example: a node with pins always yields false, whatever its mode.
        /// </summary>
        internal bool NoDefaultOrgConnectionPoint
        {
            get
            {
                return Org.Pins == null &&
                    (Org.OutConnectionMode == ConnectionMode.Center ||
                    (Org.OutConnectionMode == ConnectionMode.LinkDecision && !IsAdjustOrg));
            }
        }
        /// <summary>
        /// Destination counterpart, reading the destination's InConnectionMode and IsAdjustDst.
        /// </summary>
        internal bool NoDefaultDstConnectionPoint
        {
            get
            {
                return Dst.Pins == null &&
                    (Dst.InConnectionMode == ConnectionMode.Center ||
                    (Dst.InConnectionMode == ConnectionMode.LinkDecision && !IsAdjustDst));
            }
        }
        internal bool IsFirstSegmentHorizontal
        {
            get { return m_blnFirstSegmentHorizontal; }
            set { m_blnFirstSegmentHorizontal = value; }
        }
        internal double OrthoMargin
        {
            get { return m_OrthoMargin; }
            set { m_OrthoMargin = value; }
        }
        /// <summary>
        /// Compares the two ends by reference, so two unset ends also count as a loop.
        /// </summary>
        internal bool IsLoop { get { return Org == Dst; } }
        /// <summary>
        /// True for every LineStyle value other than the five listed. In the switch statements of
        /// this class these are the HV… and VH… names.
        /// </summary>
        internal bool IsHVStyle
        {
            get
            {
                return LineStyle != LineStyle.Spline && LineStyle != LineStyle.Bezier && LineStyle != LineStyle.Database &&
                    LineStyle != LineStyle.Polyline && LineStyle != LineStyle.Orthogonal;
            }
        }
        internal bool IsBezierOrSpline { get { return LineStyle == LineStyle.Bezier || LineStyle == LineStyle.Spline; } }
        /// <summary>
        /// AddPoint, RemovePoint and ClearPoints accept only these two styles.
        /// </summary>
        internal bool IsPolylineOrSpline { get { return LineStyle == LineStyle.Polyline || LineStyle == LineStyle.Spline; } }
        /// <summary>
        /// Public entry for SwapEnds; nothing happens when the link has no owning AddFlow.
        /// </summary>
        public void Reverse()
        {
            SwapEnds();
        }
        /// <summary>
        /// The style and coordinate checks come before the AddFlow check. An invalid call therefore
        /// throws even on an unattached link, while a valid call on an unattached link silently
        /// does nothing.
        /// </summary>
        public void AddPoint(Point pt)
        {
            if (!IsPolylineOrSpline) throw new AddFlowException(Messages.ChangePointsError);
            if (pt.X < 0 || pt.Y < 0) throw new AddFlowException(Messages.OutOfArea);
            if (AddFlow == null) return;
            if (AddFlow.TaskManager.IsRecording)
            {
                AddFlow.TaskManager.SubmitTask(new LinkStretchTask(this));
            }
            // Inserting before the last point keeps the destination last. Example: adding C to [A,
            // B] gives [A, C, B].
            Points.Insert(Points.Count - 1, pt);
            // Here only the Center connection mode resnaps the ends, tested on the node's mode
            // alone. NoDefaultOrgConnectionPoint, by contrast, also looks at pins and
            // LinkDecision.
            if (Org.OutConnectionMode == ConnectionMode.Center) SnapOrgToBounds();
            if (Dst.InConnectionMode == ConnectionMode.Center) SnapDstToBounds();
            if (IsSelected)
            {
                DetachAdorner(AddFlow);
                AttachAdorner(AddFlow);
            }
            // The segments this link contributes have changed, so the AddFlow's jump data is
            // marked stale before Refresh.
            AddFlow.jumpsDirty = true;
            Refresh();
        }
        public void RemovePoint(int index)
        {
            if (!IsPolylineOrSpline) throw new AddFlowException(Messages.ChangePointsError);
            // Only interior points can be removed: the index must lie strictly between 0 and Count
            // - 1. Example: with four points only 1 and 2 are accepted, and a two-point link
            // accepts no index.
            if (Points == null || index <= 0 || index >= Points.Count - 1) throw new IndexOutOfRangeException();
            if (AddFlow == null) return;
            if (AddFlow.TaskManager.IsRecording)
            {
                AddFlow.TaskManager.SubmitTask(new LinkStretchTask(this));
            }
            Points.RemoveAt(index);
            if (Org.OutConnectionMode == ConnectionMode.Center) SnapOrgToBounds();
            if (Dst.InConnectionMode == ConnectionMode.Center) SnapDstToBounds();
            if (IsSelected)
            {
                DetachAdorner(AddFlow);
                AttachAdorner(AddFlow);
            }
            AddFlow.jumpsDirty = true;
            Refresh();
        }
        /// <summary>
        /// Drops every added bend by rebuilding the route with RerouteLink. For Polyline and Spline
        /// that gives two points, or four for a loop.
        /// </summary>
        public void ClearPoints()
        {
            if (!IsPolylineOrSpline) throw new AddFlowException(Messages.ChangePointsError);
            if (AddFlow == null) return;
            if (AddFlow.TaskManager.IsRecording)
            {
                AddFlow.TaskManager.SubmitTask(new LinkStretchTask(this));
            }
            RerouteLink();
            if (Org.OutConnectionMode == ConnectionMode.Center) SnapOrgToBounds();
            if (Dst.InConnectionMode == ConnectionMode.Center) SnapDstToBounds();
            if (IsSelected)
            {
                DetachAdorner(AddFlow);
                AttachAdorner(AddFlow);
            }
            AddFlow.jumpsDirty = true;
            Refresh();
        }
        public int CountPoints()
        {
            // Returns 0 rather than throwing when no collection exists.
            if (Points == null) return 0;
            return Points.Count;
        }
        public Point GetPoint(int index)
        {
            if (Points == null || index < 0 || index > Points.Count - 1) throw new IndexOutOfRangeException();
            return Points[index];
        }
        /// <summary>
        /// Valid indices run from 0 to Count - 1. An end point is refused when its node connects at
        /// its Center, because that end is resnapped to the outline right afterwards.
        /// </summary>
        public void SetPoint(Point pt, int index)
        {
            if (Points == null || index < 0 || index > Points.Count - 1) throw new IndexOutOfRangeException();
            if (index == 0)
            {
                if (Org.OutConnectionMode == ConnectionMode.Center) throw new AddFlowException(Messages.AdjustOriginPointError);
            }
            if (index == Points.Count - 1)
            {
                if (Dst.InConnectionMode == ConnectionMode.Center) throw new AddFlowException(Messages.AdjustDestinationPointError);
            }
            if (AddFlow == null) return;
            if (AddFlow.TaskManager.IsRecording)
            {
                AddFlow.TaskManager.SubmitTask(new LinkStretchTask(this));
            }
            SetPointAt(index, pt);
            if (Org.OutConnectionMode == ConnectionMode.Center) SnapOrgToBounds();
            if (Dst.InConnectionMode == ConnectionMode.Center) SnapDstToBounds();
            // The point count does not change here, so the existing adorner is repositioned rather
            // than rebuilt; a link without an adorner is skipped.
            if (IsSelected && LinkAdorner != null) LinkAdorner.Reposition(AddFlow);
            AddFlow.jumpsDirty = true;
            Refresh();
        }
        public Pin GetOrgPin()
        {
            // Returns null when the origin has no pins or PinOrgIndex lies outside them, including
            // the default -1.
            if (Org.Pins == null) return null;
            if (PinOrgIndex >= 0 && PinOrgIndex < Org.Pins.Count)
            {
                return Org.Pins[PinOrgIndex];
            }
            return null;
        }
        public Pin GetDstPin()
        {
            if (Dst.Pins == null) return null;
            if (PinDstIndex >= 0 && PinDstIndex < Dst.Pins.Count)
            {
                return Dst.Pins[PinDstIndex];
            }
            return null;
        }
        /// <summary>
        /// Reverses the link's direction in place: the ends are exchanged, the point order is
        /// reversed and the route is realigned, all recorded under one Reverse action. If an action
        /// is already open, the task joins it and this method neither starts nor ends one.
        /// Otherwise it starts its own action and ends it at the bottom.
        /// </summary>
        internal void SwapEnds()
        {
            bool Recording = false;
            if (AddFlow == null) return;
            if (AddFlow.TaskManager.IsRecording)
            {
                Recording = AddFlow.TaskManager.IsActionStarted();
                if (!Recording) AddFlow.TaskManager.StartAction(Action.Reverse);
            }
            if (AddFlow.TaskManager.IsRecording)
            {
                AddFlow.TaskManager.SubmitTask(new LinkReverseTask(this));
            }
            // The link leaves both nodes' Links before the swap and rejoins them after, so each
            // list holds it again under its new role.
            bool ok = Org.Links.Remove(this);
            Dst.Links.Remove(this);
            Node oldOrg = Org;
            Node oldDst = Dst;
            // The fields are swapped, not the properties: the setters would move the link between
            // the nodes' Links themselves and record an end change of their own.
            m_Org = oldDst;
            m_Dst = oldOrg;
            // Reverses Points in place by swapping pairs from the outside in. With n = 5, indices
            // 0 and 4 swap, 1 and 3 swap, and index 2 stays.
            int n = Points.Count;
            for (int i = 0; i < n / 2; i++)
            {
                Point pt = Points[i];
                Points[i] = Points[n - i - 1];
                Points[n - i - 1] = pt;
            }
            oldDst.Links.Add(this);
            oldOrg.Links.Add(this);
            // Only HV styles need realignment after reversal. Each end then resnaps according to
            // its own node's mode, which may differ from the mode used in its old role.
            if (IsHVStyle)
            {
                AdjustOrthoEnds();
            }
            if (Org.OutConnectionMode == ConnectionMode.Center) SnapOrgToBounds();
            if (Dst.InConnectionMode == ConnectionMode.Center) SnapDstToBounds();
            // Segment order has changed, so crossing data is marked stale before Refresh.
            AddFlow.jumpsDirty = true;
            Refresh();
            if (IsSelected)
            {
                DetachAdorner(AddFlow);
                AttachAdorner(AddFlow);
            }
            if (AddFlow.TaskManager.IsRecording)
            {
                if (!Recording)
                {
                    AddFlow.TaskManager.EndAction();
                }
            }
        }
        /// <summary>
        /// Does nothing without an owning AddFlow. Otherwise it draws, in order, a hit area, the
        /// line, the arrow heads and the text, and closing the context commits the drawing.
        /// </summary>
        internal override void Render()
        {
            if (AddFlow == null) return;
            // The visual is created once and reused; RenderOpen replaces its previous content on
            // each call.
            if (Visual == null) Visual = new DrawingVisual();
            PathGeometry pg = CalcOrgPathGeometry();
            DrawingContext dc = Visual.RenderOpen();
            // An invisible stroke, LinkSelectionAreaWidth wider than the line, is drawn first. A
            // Transparent brush, unlike a null one, still takes part in WPF hit testing, so clicks
            // near the line reach this visual.
            Pen SelectionPen = new Pen(Brushes.Transparent, AddFlow.LinkSelectionAreaWidth + StrokeThickness);
            dc.DrawGeometry(null, SelectionPen, pg);
            Pen p = new Pen(Stroke, StrokeThickness);
            p.DashStyle = DashStyle;
            p.Freeze();
            dc.DrawGeometry(null, p, pg);
            // Arrow heads get their own solid pen, so a dashed link style does not break their
            // outlines.
            Pen ArrowHeadsPen = new Pen(Stroke, StrokeThickness);
            ArrowHeadsPen.DashStyle = DashStyles.Solid;
            ArrowHeadsPen.Freeze();
            // The destination arrow points along the last segment, from BeforeLast to Last, which
            // needs at least two points. For Spline routes with more than two points, BeforeLast
            // is replaced by GetCentralControlPointForSpline's result. For Bezier it is replaced
            // by CalculateBezierControlPointAtRatio over all four points.
            if (ArrowGeometryDst != null)
            {
                Point BeforeLast, Last;
                BeforeLast = Points[Points.Count - 2];
                Last = Points[Points.Count - 1];
                if (LineStyle == LineStyle.Spline && Points.Count > 2)
                {
                    Point BeforeSecondLast = Points[Points.Count - 3];
                    BeforeLast = GeometryPointExtractor.GetCentralControlPointForSpline(BeforeSecondLast, BeforeLast, Last, Last);
                }
                else if (LineStyle == LineStyle.Bezier)
                {
                    BeforeLast = GeometryPointExtractor.CalculateBezierControlPointAtRatio(Points[0], Points[1], Points[2], Points[3]);
                }
                Geometry g = TransformArrow(ArrowGeometryDst, BeforeLast, Last);
                dc.DrawGeometry(Fill, ArrowHeadsPen, g);
            }
            if (ArrowGeometryOrg != null)
            {
                // The origin arrow uses the first segment reversed, from Second to First. The
                // Bezier helper receives the four points in reverse order, matching the
                // destination case seen from the other end.
                Point Second, First;
                Second = Points[1];
                First = Points[0];
                if (LineStyle == LineStyle.Spline && Points.Count > 2)
                {
                    Point Third = Points[2];
                    Second = GeometryPointExtractor.GetCentralControlPointForSpline(Third, Second, First, First);
                }
                else if (LineStyle == LineStyle.Bezier)
                {
                    Second = GeometryPointExtractor.CalculateBezierControlPointAtRatio(Points[3], Points[2], Points[1], Points[0]);
                }
                Geometry g = TransformArrow(ArrowGeometryOrg, Second, First);
                dc.DrawGeometry(Fill, ArrowHeadsPen, g);
            }
            if (ArrowGeometryMid != null)
            {
                // Each mid arrow runs from a segment's start to its midpoint, and TransformArrow
                // puts the tip at that midpoint. A route of n points gets n - 1 arrows.
                if (!IsBezierOrSpline)
                {
                    for (int i = 0; i < Points.Count - 1; i++)
                    {
                        Point Pt = Points[i];
                        Point Next = GeometryPointExtractor.GetMiddlePoint(Points[i], Points[i + 1]);
                        Geometry g = TransformArrow(ArrowGeometryMid, Pt, Next);
                        dc.DrawGeometry(Fill, ArrowHeadsPen, g);
                    }
                }
            }
            string s = Text;
            // Text is drawn only when non-empty. The context is translated to the anchor from
            // GetMiddlePoint so the text can be laid out around (0, 0).
            if (!string.IsNullOrEmpty(s))
            {
                Point ptmiddle = GetMiddlePoint(pg);
                TranslateTransform tf1 = new TranslateTransform(ptmiddle.X, ptmiddle.Y);
                dc.PushTransform(tf1);
                double r = 0;
                // GetRotation measures angles with Y pointing up, while a WPF RotateTransform
                // turns clockwise on screen, so the angle is negated. Example: a segment going
                // down and to the right at 45° gives r = -45 and a transform of +45, which tilts
                // the text along it.
                if (IsOrientedText)
                {
                    r = GetRotation();
                    RotateTransform tf2 = new RotateTransform(-r);
                    dc.PushTransform(tf2);
                }
                Typeface face = new Typeface(FontFamily, FontStyle, FontWeight, FontStretch);
                // Text is shaped with the invariant culture and left-to-right flow, whatever the
                // system settings.
                FormattedText formtext = new FormattedText(s, System.Globalization.CultureInfo.InvariantCulture, FlowDirection.LeftToRight, face, FontSize, Foreground);
                // A decoration collection is attached only when at least one of the two flags is
                // set.
                if (FontUnderline || FontStrikethrough)
                {
                    TextDecorationCollection tdc = new TextDecorationCollection();
                    if (FontUnderline) tdc.Add(TextDecorations.Underline);
                    if (FontStrikethrough) tdc.Add(TextDecorations.Strikethrough);
                    formtext.SetTextDecorations(tdc);
                }
                Point ptt;
                // For text 40 wide and 16 high, Opaque draws it from (-20, -8) over a white 40 ×
                // 16 box centred on the anchor. Transparent draws it from (-20, 0), centred
                // horizontally with its top on the anchor.
                if (this.BackMode == BackMode.Opaque)
                {
                    ptt = new Point(-formtext.Width / 2, -formtext.Height / 2);
                    Rect rect = new Rect(ptt, new Size(formtext.Width, formtext.Height));
                    dc.DrawRectangle(Brushes.White, new Pen(Brushes.Transparent, 0), rect);
                }
                else ptt = new Point(-formtext.Width / 2, 0);
                dc.DrawText(formtext, ptt);
                if (r != 0) dc.Pop();
                dc.Pop();
            }
            dc.Close();
        }
        /// <summary>
        /// Chooses the outline that Render draws, GetMiddlePoint measures and GetPointAtFraction
        /// samples. Bezier and Spline ignore jumps and rounding. Other styles use jump arcs when
        /// the AddFlow allows jumps, crossing data exists and no interaction is active. Failing
        /// that, they use rounded corners when RoundedCornerSize is positive and there are more
        /// than two points, and otherwise a plain polyline. The default branch needs an owning
        /// AddFlow.
        /// </summary>
        PathGeometry CalcOrgPathGeometry()
        {
            PathGeometry ptGeometry = null;
            switch (LineStyle)
            {
                case LineStyle.Bezier: ptGeometry = GetBezierPath(); break;
                case LineStyle.Spline: ptGeometry = GetSplinePath(); break;
                default:
                    AddFlow af = AddFlow;
                    if (af.CanShowJumps && SegmentCrossings != null && !af.IsInteractionActive())
                    {
                        ptGeometry = GetPathForLinkJumps(af);
                    }
                    else
                    {
                        if (RoundedCornerSize > 0 && Points.Count > 2)
                        {
                            ptGeometry = GetPathGeometryRounded();
                            break;
                        }
                        ptGeometry = GetPathGeometry();
                    }
                    break;
            }

            return ptGeometry;
        }
        /// <summary>
        /// The whole spline is held in one PolyLineSegment that
        /// GeometryPointExtractor.AddPointsToPolyline fills from Points; the figure starts at the
        /// first point.
        /// </summary>
        PathGeometry GetSplinePath()
        {
            PathGeometry Geometry = new PathGeometry();
            PathFigure Figure = new PathFigure();
            Figure.StartPoint = Points[0];
            PolyLineSegment Segment = new PolyLineSegment();
            GeometryPointExtractor.AddPointsToPolyline(Segment, Points);
            Figure.Segments.Add(Segment);
            Geometry.Figures.Add(Figure);
            return Geometry;
        }
        /// <summary>
        /// One cubic segment with Points[1] and Points[2] as control points, so exactly the first
        /// four points are used and any further ones are ignored.
        /// </summary>
        PathGeometry GetBezierPath()
        {
            PathGeometry Geometry = new PathGeometry();
            PathFigure Figure = new PathFigure();
            Figure.StartPoint = Points[0];
            BezierSegment Segment = new BezierSegment();
            Segment.Point1 = Points[1];
            Segment.Point2 = Points[2];
            Segment.Point3 = Points[3];
            Figure.Segments.Add(Segment);
            Geometry.Figures.Add(Figure);
            return Geometry;
        }
        /// <summary>
        /// Straight segments through every point in order; the figure is left open.
        /// </summary>
        PathGeometry GetPathGeometry()
        {
            PathGeometry Geometry = new PathGeometry();
            PathFigure Figure = new PathFigure();
            Figure.StartPoint = Points[0];
            PolyLineSegment Segment = new PolyLineSegment();
            for (int i = 0; i < Points.Count; i++)
            {
                Segment.Points.Add(Points[i]);
            }
            Figure.Segments.Add(Segment);
            Geometry.Figures.Add(Figure);
            return Geometry;
        }
        /// <summary>
        /// Cuts each interior corner. The line stops RoundedCornerSize before the corner, a cubic
        /// with both control points on the corner carries it round, and the path resumes
        /// RoundedCornerSize after the corner. Example: (0,0), (100,0), (100,50) with size 10 gives
        /// a line to (90,0), a curve to (100,10), then a line to (100,50).
        /// </summary>
        PathGeometry GetPathGeometryRounded()
        {
            Size RSize = new Size(RoundedCornerSize, RoundedCornerSize);
            PathGeometry Geometry = new PathGeometry();
            PathFigure Figure = new PathFigure();
            Figure.StartPoint = Points[0];
            for (var i = 0; i < Points.Count - 2; i++)
            {
                Point current = NearPointAtStart(Points, i, RSize);
                Point next = NearPointAtEnd(Points, i, RSize);
                // NearPointAtStart and NearPointAtEnd return (0, 0) for a zero-length segment, and
                // that value is what is tested here. A corner next to a repeated point, or one
                // whose near point lands exactly on the origin, is therefore drawn as a sharp line
                // to the corner.
                if (current.X == 0 && current.Y == 0 || next.X == 0 && next.Y == 0)
                {
                    LineSegment lineSegment = new LineSegment();
                    lineSegment.Point = Points[i + 1];
                    Figure.Segments.Add(lineSegment);
                }
                else
                {
                    LineSegment lineSegment = new LineSegment();
                    lineSegment.Point = current;
                    Figure.Segments.Add(lineSegment);
                    BezierSegment BezierSegment = new BezierSegment();
                    BezierSegment.Point1 = Points[i + 1];
                    BezierSegment.Point2 = Points[i + 1];
                    BezierSegment.Point3 = next;
                    Figure.Segments.Add(BezierSegment);
                }
            }
            // The final straight line reaches the destination end after the last corner.
            LineSegment ls = new LineSegment();
            ls.Point = Points[Points.Count - 1];
            Figure.Segments.Add(ls);
            Geometry.Figures.Add(Figure);
            return Geometry;
        }
        /// <summary>
        /// Walks the collapsed point list segment by segment. For each segment it orders that
        /// segment's crossings by distance from where the segment currently starts. It then adds a
        /// line and an arc of radius JumpSize for each crossing this link must jump, and finishes
        /// the segment with a straight line or a rounded corner. PointAccumulator carries the end
        /// of the previous piece, which after a rounded corner is the point past the corner rather
        /// than the vertex.
        /// </summary>
        PathGeometry GetPathForLinkJumps(AddFlow af)
        {
            Size JSize = new Size(JumpSize, JumpSize);
            Point PointAccumulator = Points[0];
            PathGeometry Geometry = new PathGeometry();
            PathFigure Figure = new PathFigure();
            Figure.StartPoint = PointAccumulator;
            // Pts is sized for the full list, but only the first PointsCount entries, as returned
            // by CollapseDuplicatePoints, are meaningful.
            Point[] Pts = new Point[Points.Count];
            int PointsCount = CollapseDuplicatePoints(Pts);
            for (int i = 0; i < PointsCount - 1; i++)
            {
                Point SourcePoint = PointAccumulator;
                Point NextSeedPoint = Pts[i + 1];
                List<LinkSegmentPoint> SortedSegmentPoints = SegmentCrossings[i];
                if (SortedSegmentPoints != null)
                {
                    int Count = SortedSegmentPoints.Count;
                    if (Count > 0)
                    {
                        // The list is copied into an array, so sorting here never reorders the
                        // shared SegmentCrossings lists.
                        LinkSegmentPoint[] SortedPoints = new LinkSegmentPoint[Count];
                        SortedSegmentPoints.CopyTo(0, SortedPoints, 0, Count);
                        // To sort by distance from the segment start, each point is shifted so
                        // that start becomes the origin, sorted by PointDistanceComparer, which
                        // measures from (0, 0), and shifted back. Example: start (100,50) with
                        // crossings at (130,50) and (110,50) gives relative (30,0) and (10,0), so
                        // (110,50) comes first. A single crossing needs no sorting.
                        if (Count > 1)
                        {
                            for (int j = 0; j < Count; j++)
                            {
                                Point Pt = SortedPoints[j].Point;
                                Pt.X -= SourcePoint.X;
                                Pt.Y -= SourcePoint.Y;
                                SortedPoints[j].Point = Pt;
                            }
                            Array.Sort(SortedPoints, new PointDistanceComparer());
                            for (var j = 0; j < Count; j++)
                            {
                                Point Pt = SortedPoints[j].Point;
                                Pt.X += SourcePoint.X;
                                Pt.Y += SourcePoint.Y;
                                SortedPoints[j].Point = Pt;
                            }
                        }
                        // deltay is taken with Y pointing up. sinx and cosx are the components of
                        // the segment direction, and the offsets cosyh and sinxw tilt the arc
                        // endpoints to follow the segment's slope.
                        double deltax = NextSeedPoint.X - SourcePoint.X;
                        double deltay = SourcePoint.Y - NextSeedPoint.Y;
                        double Dist = Math.Sqrt(deltax * deltax + deltay * deltay);
                        // A zero-length piece moves on to the next segment without adding any
                        // figure segment or updating PointAccumulator.
                        if (Dist == 0) continue;
                        double sinx = deltax / Dist;
                        double cosx = deltay / Dist;
                        double cosyh = JumpSize * cosx;
                        double sinxw = JumpSize * sinx;
                        for (int j = 0; j < Count; j++)
                        {
                            // Of two crossing links, only the one later in af.Items draws the
                            // jump. A link crossing itself jumps only on the later segment, where
                            // the recorded Segment is lower than i. Example: this link at index 5
                            // jumps a link at index 2 but not one at index 7.
                            int CurrentIndex = af.Items.IndexOf(this);
                            int TestedIndex = af.Items.IndexOf(SortedPoints[j].Link);
                            if (CurrentIndex <= TestedIndex && (this != SortedPoints[j].Link || SortedPoints[j].Segment >= i)) continue;
                            Point CurrentPt = SortedPoints[j].Point;
                            // A crossing within JumpSize of the previous entry in both X and Y is
                            // merged into it. The comparison is with the previous sorted entry,
                            // whether or not that one produced an arc, so clustered crossings
                            // yield a single arc.
                            if (j > 0)
                            {
                                Point PreviousPt = SortedPoints[j - 1].Point;
                                if (CurrentPt.X > PreviousPt.X - JumpSize &&
                                    CurrentPt.X < PreviousPt.X + JumpSize &&
                                    CurrentPt.Y > PreviousPt.Y - JumpSize &&
                                    CurrentPt.Y < PreviousPt.Y + JumpSize) continue;
                            }
                            Point Pt1 = new Point();
                            Point Pt2 = new Point();
                            // On mostly horizontal pieces, the arc's endpoints lie JumpSize before
                            // and after the crossing in X, with Y shifted by cosyh along the
                            // slope. On mostly vertical ones, they lie JumpSize away in Y, with X
                            // shifted by sinxw. Pt1 is always the endpoint reached first when
                            // travelling along the segment.
                            if (Math.Abs(deltax) >= Math.Abs(deltay))
                            {
                                if (deltax >= 0)
                                {
                                    Pt1.X = CurrentPt.X - JumpSize;
                                    Pt1.Y = CurrentPt.Y + cosyh;
                                    Pt2.X = CurrentPt.X + JumpSize;
                                    Pt2.Y = CurrentPt.Y - cosyh;
                                }
                                else
                                {
                                    Pt1.X = CurrentPt.X + JumpSize;
                                    Pt1.Y = CurrentPt.Y + cosyh;
                                    Pt2.X = CurrentPt.X - JumpSize;
                                    Pt2.Y = CurrentPt.Y - cosyh;
                                }
                            }
                            else
                            {
                                if (deltay >= 0)
                                {
                                    Pt1.X = CurrentPt.X - sinxw;
                                    Pt1.Y = CurrentPt.Y + JumpSize;
                                    Pt2.X = CurrentPt.X + sinxw;
                                    Pt2.Y = CurrentPt.Y - JumpSize;
                                }
                                else
                                {
                                    Pt1.X = CurrentPt.X - sinxw;
                                    Pt1.Y = CurrentPt.Y - JumpSize;
                                    Pt2.X = CurrentPt.X + sinxw;
                                    Pt2.Y = CurrentPt.Y + JumpSize;
                                }
                            }
                            // The straight line runs up to the arc's start, and the arc bridges
                            // the crossing itself.
                            LineSegment lineSegment = new LineSegment();
                            lineSegment.Point = Pt1;
                            Figure.Segments.Add(lineSegment);
                            ArcSegment arcSegment = new ArcSegment();
                            arcSegment.Point = Pt2;
                            arcSegment.Size = JSize;
                            // The sweep depends on which endpoint lies further left, so on a
                            // horizontal line the bump lands on the same side whichever way the
                            // line runs. Example with JumpSize 3 at (50,10): left to right, the
                            // arc goes clockwise from (47,10) to (53,10). Right to left, it goes
                            // counterclockwise from (53,10) to (47,10), tracing the same half
                            // circle.
                            SweepDirection clock = Pt1.X < Pt2.X ? SweepDirection.Clockwise : SweepDirection.Counterclockwise;
                            arcSegment.SweepDirection = clock;
                            Figure.Segments.Add(arcSegment);
                        }
                    }
                }
                // After its crossings, the piece ends at its vertex, or at a cut corner built as
                // in GetPathGeometryRounded when rounding applies and another segment follows.
                // PointAccumulator then becomes the point past the corner, so the next segment's
                // crossings are sorted from there.
                if (RoundedCornerSize > 0 && PointsCount > 2 && i < PointsCount - 2)
                {
                    Size RSize = new Size(RoundedCornerSize, RoundedCornerSize);
                    Point current = NearPointAtStart(Pts, i, RSize);
                    Point next = NearPointAtEnd(Pts, i, RSize);
                    if (current.X == 0 && current.Y == 0 || next.X == 0 && next.Y == 0)
                    {
                        LineSegment lineSegment = new LineSegment();
                        lineSegment.Point = Pts[i + 1];
                        Figure.Segments.Add(lineSegment);
                        PointAccumulator = Pts[i + 1];
                    }
                    else
                    {
                        LineSegment lineSegment = new LineSegment();
                        lineSegment.Point = current;
                        Figure.Segments.Add(lineSegment);
                        BezierSegment BezierSegment = new BezierSegment();
                        BezierSegment.Point1 = Pts[i + 1];
                        BezierSegment.Point2 = Pts[i + 1];
                        BezierSegment.Point3 = next;
                        Figure.Segments.Add(BezierSegment);
                        PointAccumulator = next;
                    }
                }
                else
                {
                    LineSegment lineSegment = new LineSegment();
                    lineSegment.Point = Pts[i + 1];
                    Figure.Segments.Add(lineSegment);
                    PointAccumulator = Pts[i + 1];
                }
            }
            Geometry.Figures.Add(Figure);
            return Geometry;
        }

        /// <summary>
        /// Copies Points into Pts, dropping any point equal to the last kept one, and returns the
        /// number of entries used. When AreOrthogonalPointsAligned reports the last two kept points
        /// and the new one as aligned, the new point replaces the last kept one, lengthening that
        /// segment instead of adding another. Pts needs room for Points.Count entries, and Points
        /// needs at least two.
        /// </summary>
        internal int CollapseDuplicatePoints(Point[] Pts)
        {
            int count = Points.Count;
            Pts[0] = Points[0];
            Pts[1] = Points[1];
            // When the first two points coincide, the method returns 1 at once without reading the
            // rest, and the jump path then holds only its start point.
            if (Pts[0] == Pts[1]) return 1;
            int n = 2;
            if (count > 2)
            {
                for (int i = 2; i < count; i++)
                {
                    Point pt = Points[i];
                    if (pt == Pts[n - 1]) continue;
                    bool Aligned = GeometryPointExtractor.AreOrthogonalPointsAligned(Pts[n - 2], Pts[n - 1], pt);
                    if (Aligned)
                    {
                        Pts[n - 1] = pt;
                    }
                    else
                    {
                        Pts[n] = pt;
                        n++;
                    }
                }
            }
            return n;
        }
        /// <summary>
        /// Steps back from Points[number + 1] along the segment that ends there, by a.Width in X
        /// and a.Height in Y scaled by the direction's components; the callers pass equal sizes. dy
        /// is taken with Y up, so the Y term is added. Example: segment (0,0) to (100,0) with size
        /// 10 gives (90,0). A zero-length segment gives (0,0).
        /// </summary>
        Point NearPointAtStart(IList<Point> Points, int number, Size a)
        {
            double dx, dy, d, sinx, cosy;
            Point p;
            dx = Points[number + 1].X - Points[number].X;
            dy = Points[number].Y - Points[number + 1].Y;
            d = Math.Sqrt(dx * dx + dy * dy);
            if (d > 0)
            {
                sinx = dx / d;
                cosy = dy / d;
                p = Points[number + 1];
                return new Point(p.X - a.Width * sinx, Points[number + 1].Y + a.Height * cosy);
            }
            return new Point(0, 0);
        }
        /// <summary>
        /// Steps forward from Points[number + 1] along the following segment. Example: (100,0) to
        /// (100,50) with size 10 gives (100,10). A zero-length segment gives (0,0).
        /// </summary>
        Point NearPointAtEnd(IList<Point> Points, int number, Size a)
        {
            double dx, dy, d, sinx, cosy;
            Point p;
            dx = Points[number + 2].X - Points[number + 1].X;
            dy = Points[number + 1].Y - Points[number + 2].Y;
            d = Math.Sqrt(dx * dx + dy * dy);
            if (d > 0)
            {
                sinx = dx / d;
                cosy = dy / d;
                p = Points[number + 1];
                return new Point(p.X + a.Width * sinx, Points[number + 1].Y - a.Height * cosy);
            }
            return new Point(0, 0);
        }
        Point GetMiddlePoint(PathGeometry g)
        {
            // MiddleLine takes the midpoint of the segment from Points[n - 1] to Points[n], with n
            // = Count / 2. With 2 points that is the only segment; with 4 it is the middle
            // segment, from 1 to 2; with 5 it is also from 1 to 2. Other modes take the point at
            // half the length of the given geometry, so jump arcs and rounded corners count toward
            // that length.
            if (TextPlacementMode == TextPlacementMode.MiddleLine)
            {
                int n = Points.Count / 2;
                return GeometryPointExtractor.GetMiddlePoint(Points[n - 1], Points[n]);
            }
            Point tangent; Point point;
            g.GetPointAtFractionLength(0.5, out point, out tangent);
            return point;
        }
        /// <summary>
        /// Two-point links are interpolated directly: fraction 0.25 from (0,0) to (100,40) gives
        /// (25,10). Longer routes are sampled on the same geometry Render draws, jump arcs and
        /// rounded corners included. Fractions are of path length, not of point index.
        /// </summary>
        internal Point GetPointAtFraction(double fraction)
        {
            if (Points.Count == 2)
            {
                Point Pt = Points[0];
                return new Point(Pt.X + (Points[1].X - Points[0].X) * fraction, Points[0].Y + (Points[1].Y - Points[0].Y) * fraction);
            }
            PathGeometry Geometry = CalcOrgPathGeometry();

            Point Position; Point Tangent;
            Geometry.GetPointAtFractionLength(fraction, out Position, out Tangent);
            return Position;
        }
        /// <summary>
        /// Returns, in degrees with Y up, the angle of the central segment that MiddleLine uses,
        /// folded so text never reads upside down. Acos gives 0 to 180, the sign follows Y, and
        /// leftward segments gain 180. Example: (0,0) to (-10,-10) on screen gives 135 + 180 = 315,
        /// which Render applies as -315, the same as a 45° clockwise tilt. A zero-length segment
        /// gives 0.
        /// </summary>
        double GetRotation()
        {
            double alpha = 0;
            int n = Points.Count / 2;
            double x1 = Points[n - 1].X;
            double y1 = Points[n - 1].Y;
            double x2 = Points[n].X;
            double y2 = Points[n].Y;
            double deltax = x2 - x1;
            double deltay = -(y2 - y1);
            double d = Math.Sqrt(deltax * deltax + deltay * deltay);
            if (d == 0) alpha = 0; else
            {
                double x_normed = deltax / d;
                double y_normed = deltay / d;
                // Multiplying by 180 / 3.14159 converts the arc cosine from radians to degrees.
                alpha = 180 / 3.14159 * Math.Acos(x_normed);
                if (y_normed < 0) alpha = -alpha;
                if (x_normed < 0) alpha += 180;
            }
            return alpha;
        }
        internal override void AttachAdorner(AddFlow addflow)
        {
            // Does nothing when an adorner is already attached or the AddFlow has no adorner
            // layer; in the latter case LinkAdorner stays null.
            if (LinkAdorner == null)
            {
                AdornerLayer aLayer = AdornerLayer.GetAdornerLayer(addflow);
                if (aLayer != null)
                {
                    LinkAdorner = new LinkAdorner(addflow, this);
                    aLayer.Add(LinkAdorner);
                }
            }
        }
        internal override void DetachAdorner(AddFlow addflow)
        {
            // The reference is cleared only after removal from a layer that was found. With a null
            // AddFlow or no layer, the adorner stays recorded, and AttachAdorner will not create
            // another.
            if (LinkAdorner != null)
            {
                if (addflow != null)
                {
                    AdornerLayer aLayer = AdornerLayer.GetAdornerLayer(addflow);
                    if (aLayer != null)
                    {
                        aLayer.Remove(LinkAdorner);
                        LinkAdorner = null;
                    }
                }
            }
        }
        /// <summary>
        /// Repeats the alignment and snapping of the reattach sequence, then repositions captions
        /// and marks jumps stale instead of updating bounds and the adorner. It needs an owning
        /// AddFlow.
        /// </summary>
        internal void RefreshRoute()
        {
            if (IsHVStyle)
            {
                AdjustOrthoEnds();
            }
            else if (LineStyle == LineStyle.Orthogonal)
            {
                RouteOrthogonal();
            }
            else if (LineStyle == LineStyle.Database)
            {
                AlignDatabaseEnds();
            }
            if (NoDefaultOrgConnectionPoint)
            {
                SnapOrgToBounds();
            }
            if (NoDefaultDstConnectionPoint)
            {
                SnapDstToBounds();
            }
            UpdateCaptions();
            AddFlow.jumpsDirty = true;
            Refresh();
        }
        internal void UpdateCaptions()
        {
            // SkipUndo is forced to true for the loop and then restored to its earlier value, not
            // to false, so callers that had already set it keep their setting.
            bool ok = AddFlow.TaskManager.SkipUndo;
            AddFlow.TaskManager.SkipUndo = true;
            // Each caption moves by the distance its anchor on the link has moved, which keeps its
            // offset from the line. Example: an anchor moving from (50,50) to (60,45) takes a
            // caption at (70,30) to (80,25).
            foreach (Caption cap in Captions)
            {
                Point p = GetPointAtFraction(cap.AnchorPositionOnLink);
                Point oldp = cap.AnchorPoint;
                double deltax = p.X - oldp.X;
                double deltay = p.Y - oldp.Y;
                cap.Location = new Point(cap.Location.X + deltax, cap.Location.Y + deltay);
                cap.AnchorPoint = p;
            }
            AddFlow.TaskManager.SkipUndo = ok;
        }
        /// <summary>
        /// Stores the point, then, for HV styles only, drags neighbours so every segment stays
        /// horizontal or vertical; other styles keep just the stored point. Example with HVH points
        /// (0,0), (50,0), (50,80), (100,80) and stored ends: moving point 1 to (60,10) gives
        /// (0,10), (60,10), (60,80), (100,80), because the origin follows the new Y.
        /// </summary>
        internal void SetPointAt(int pos, Point p)
        {
            Points[pos] = p;
            int count = Points.Count;
            if (IsHVStyle)
            {
                if (pos <= 1 && !NoDefaultOrgConnectionPoint)
                {
                    if (pos == 1)
                    {
                        switch (LineStyle)
                        {
                            case LineStyle.VH:
                                // For VH the first segment is vertical, so the origin takes the
                                // new X. With only three points the same point also starts the
                                // horizontal last segment, so a stored destination takes the new
                                // Y. HV mirrors this with the axes swapped.
                                Points[0] = new Point(p.X, Points[0].Y); if (!NoDefaultDstConnectionPoint) { Points[2] = new Point(Points[2].X, p.Y); } break;
                            case LineStyle.VHV:
                            case LineStyle.VHVH:
                            case LineStyle.VHVHV:
                            case LineStyle.VHVHVH:
                            case LineStyle.VHVHVHV:
                                Points[0] = new Point(p.X, Points[0].Y); break;
                            case LineStyle.HV: Points[0] = new Point(Points[0].X, p.Y); if (!NoDefaultDstConnectionPoint) { Points[2] = new Point(p.X, Points[2].Y); } break;
                            case LineStyle.HVH:
                            case LineStyle.HVHV:
                            case LineStyle.HVHVH:
                            case LineStyle.HVHVHV:
                            case LineStyle.HVHVHVH:
                                Points[0] = new Point(Points[0].X, p.Y); break;
                        }
                    }
                }
                else if (pos >= count - 2 && !NoDefaultDstConnectionPoint)
                {
                    // Near the destination, the axis of the last segment decides. Styles ending
                    // vertically (HV, VHV, HVHV and so on) give the end the new X, and the others
                    // give it the new Y.
                    if (pos == count - 2)
                    {
                        switch (LineStyle)
                        {
                            case LineStyle.HV:
                            case LineStyle.VHV:
                            case LineStyle.HVHV:
                            case LineStyle.VHVHV:
                            case LineStyle.HVHVHV:
                            case LineStyle.VHVHVHV: Points[count - 1] = new Point(p.X, Points[count - 1].Y); break;
                            case LineStyle.VH:
                            case LineStyle.HVH:
                            case LineStyle.VHVH:
                            case LineStyle.HVHVH:
                            case LineStyle.VHVHVH:
                            case LineStyle.HVHVHVH: Points[count - 1] = new Point(Points[count - 1].X, p.Y); break;
                        }
                    }
                }
                // AdjustOrthoEnds realigns the points next to both ends, then PropagatePointMove
                // fixes the neighbours of the moved point.
                AdjustOrthoEnds();
                PropagatePointMove(p, pos);
            }
        }
        /// <summary>
        /// Realigns Points[1] with the origin and Points[Count - 2] with the destination. Each end
        /// is the stored point or, for a computed end, the node's bounds centre. In the HV family
        /// the first segment is horizontal and the last one is horizontal when Count is even; the
        /// VH family swaps the axes. Example: HVH with four points gets Points[1].Y set to the
        /// origin Y and Points[2].Y to the destination Y. HV with three points gets Points[1] at
        /// destination X and origin Y.
        /// </summary>
        internal void AdjustOrthoEnds()
        {
            int count = Points.Count;
            Point ptOrg = !NoDefaultOrgConnectionPoint ? Points[0] : GeometryPointExtractor.GetCenter(Org.Bounds);
            Point ptDst = !NoDefaultDstConnectionPoint ? Points[count - 1] : GeometryPointExtractor.GetCenter(Dst.Bounds);
            switch (LineStyle)
            {
                case LineStyle.HV:
                case LineStyle.HVH:
                case LineStyle.HVHV:
                case LineStyle.HVHVH:
                case LineStyle.HVHVHV:
                case LineStyle.HVHVHVH:
                    Points[1] = new Point(Points[1].X, ptOrg.Y);
                    if (count % 2 == 0) Points[count - 2] = new Point(Points[count - 2].X, ptDst.Y);
                    else Points[count - 2] = new Point(ptDst.X, Points[count - 2].Y);
                    break;
                case LineStyle.VH:
                case LineStyle.VHV:
                case LineStyle.VHVH:
                case LineStyle.VHVHV:
                case LineStyle.VHVHVH:
                case LineStyle.VHVHVHV:
                    Points[1] = new Point(ptOrg.X, Points[1].Y);
                    if (count % 2 == 0) Points[count - 2] = new Point(ptDst.X, Points[count - 2].Y);
                    else Points[count - 2] = new Point(Points[count - 2].X, ptDst.Y);
                    break;
            }
        }
        /// <summary>
        /// Moves the origin and shifts Points[1] perpendicular to the first segment so that segment
        /// keeps its axis: the HV family copies the new Y, the VH family the new X. Other styles
        /// move Points[0] alone.
        /// </summary>
        internal void MoveOrgPoint(Point pt)
        {
            PointCollection pts = Points;
            switch (LineStyle)
            {
                case LineStyle.HV:
                case LineStyle.HVH:
                case LineStyle.HVHV:
                case LineStyle.HVHVH:
                case LineStyle.HVHVHV:
                case LineStyle.HVHVHVH:
                    pts[1] = new Point(pts[1].X, pt.Y);
                    break;
                case LineStyle.VH:
                case LineStyle.VHV:
                case LineStyle.VHVH:
                case LineStyle.VHVHV:
                case LineStyle.VHVHVH:
                case LineStyle.VHVHVHV:
                    pts[1] = new Point(pt.X, pts[1].Y);
                    break;
            }
            pts[0] = pt;
        }
        /// <summary>
        /// Same for the destination, where the parity of the count gives the last segment's axis.
        /// Example: a four-point HVH route ends horizontally, so Points[2] takes the new Y.
        /// </summary>
        internal void MoveDstPoint(Point pt)
        {
            PointCollection pts = Points;
            int last = pts.Count - 1;
            switch (LineStyle)
            {
                case LineStyle.HV:
                case LineStyle.HVH:
                case LineStyle.HVHV:
                case LineStyle.HVHVH:
                case LineStyle.HVHVHV:
                case LineStyle.HVHVHVH:
                    if (pts.Count % 2 == 0) pts[last - 1] = new Point(pts[last - 1].X, pt.Y);
                    else pts[last - 1] = new Point(pt.X, pts[last - 1].Y);
                    break;
                case LineStyle.VH:
                case LineStyle.VHV:
                case LineStyle.VHVH:
                case LineStyle.VHVHV:
                case LineStyle.VHVHVH:
                case LineStyle.VHVHVHV:
                    if (pts.Count % 2 == 0) pts[last - 1] = new Point(pt.X, pts[last - 1].Y);
                    else pts[last - 1] = new Point(pts[last - 1].X, pt.Y);
                    break;
            }
            pts[last] = pt;
        }
        /// <summary>
        /// Moves any end with a valid pin to that pin's location, then realigns the two points next
        /// to the ends as AdjustOrthoEnds does, using IsFirstSegmentHorizontal in place of the
        /// style name. The bends in between stay where they were, and no new route is computed.
        /// Returns quietly when there is no point list.
        /// </summary>
        internal void RouteOrthogonal()
        {
            if (Points == null) return;
            int count = Points.Count;
            if (Org.Pins != null && PinOrgIndex >= 0 && PinOrgIndex < Org.Pins.Count)
            {
                Points[0] = AddFlow.GetPinPoint(Org, m_intPinOrgIndex);
            }
            if (Dst.Pins != null && PinDstIndex >= 0 && PinDstIndex < Dst.Pins.Count)
            {
                Points[count - 1] = AddFlow.GetPinPoint(Dst, m_intPinDstIndex);
            }
            Point ptOrg = NoDefaultOrgConnectionPoint ? GeometryPointExtractor.GetCenter(Org.Bounds) : Points[0];
            Point ptDst = NoDefaultDstConnectionPoint ? GeometryPointExtractor.GetCenter(Dst.Bounds) : Points[count - 1];
            if (IsFirstSegmentHorizontal)
            {
                Points[1] = new Point(Points[1].X, ptOrg.Y);
                if (count % 2 == 0) Points[count - 2] = new Point(Points[count - 2].X, ptDst.Y);
                else Points[count - 2] = new Point(ptDst.X, Points[count - 2].Y);
            }
            else
            {
                Points[1] = new Point(ptOrg.X, Points[1].Y);
                if (count % 2 == 0) Points[count - 2] = new Point(ptDst.X, Points[count - 2].Y);
                else Points[count - 2] = new Point(Points[count - 2].X, ptDst.Y);
            }
        }
        /// <summary>
        /// Levels the two inner points of the four-point Database shape with their ends, so the
        /// first and last segments stay horizontal; X values are untouched.
        /// </summary>
        internal void AlignDatabaseEnds()
        {
            Point ptOrg = !NoDefaultOrgConnectionPoint ? Points[0] : GeometryPointExtractor.GetCenter(Org.Bounds);
            Point ptDst = !NoDefaultDstConnectionPoint ? Points[3] : GeometryPointExtractor.GetCenter(Dst.Bounds);
            Points[1] = new Point(Points[1].X, ptOrg.Y);
            Points[2] = new Point(Points[2].X, ptDst.Y);
        }
        /// <summary>
        /// Rebuilds the points from scratch for the current style. Both ends' connection modes are
        /// set to Center for the duration, so for nodes without pins the NoDefault checks report
        /// computed ends and the builders use outlines and centres; the saved modes are restored
        /// afterwards. The builder runs twice in a row, and the points from the second pass are
        /// kept. Does nothing without an owning AddFlow.
        /// </summary>
        internal void RerouteLink()
        {
            if (AddFlow == null) return;
            ConnectionMode orgMode = Org.OutConnectionMode;
            Org.OutConnectionMode = ConnectionMode.Center;
            ConnectionMode dstMode = Dst.InConnectionMode;
            Dst.InConnectionMode = ConnectionMode.Center;
            for (int pass = 0; pass < 2; pass++)
            {
                if (LineStyle == LineStyle.Database)
                {
                    CreateDatabasePoints();
                }
                else if (LineStyle == LineStyle.Bezier)
                {
                    CreateBezierPoints();
                }
                else if (LineStyle == LineStyle.Orthogonal)
                {
                    CreateOrthogonalPoints();
                }
                else if (IsHVStyle)
                {
                    CreateStraightPoints();
                    BuildAnchoredPoints();
                }
                else
                {
                    CreateStraightPoints();
                }
            }
            Org.OutConnectionMode = orgMode;
            Dst.InConnectionMode = dstMode;
        }
        /// <summary>
        /// Replaces Points with the route from OrthogonalRouter.CalculatePoints and records the
        /// first segment's axis for later edits. The last segment's axis is also read here and used
        /// only for grid snapping.
        /// </summary>
        void CreateOrthogonalPoints()
        {
            Points = OrthogonalRouter.CalculatePoints(Org, Dst, PinOrgIndex, PinDstIndex, OrthoMargin);
            int count = Points.Count;
            IsFirstSegmentHorizontal = Points[0].Y == Points[1].Y;
            bool LastSegmentHorizontal = Points[count - 1].Y == Points[count - 2].Y;
            if (AddFlow != null && AddFlow.GridSnap)
            {
                for (int i = 1; i < count - 1; i++)
                {
                    Points[i] = AddFlow.SnapToGrid(Points[i]);
                    // Grid snapping moves every interior point, but not the ends. The checks at i
                    // == 1 and i == count - 2 undo the snap on the axis shared with the
                    // neighbouring end, keeping the end segments axis-parallel. Example: origin
                    // (13,27), horizontal first segment, Points[1] snapped to (40,30), which
                    // becomes (40,27). With three points both checks apply to the same point.
                    if (i == 1)
                    {
                        if (IsFirstSegmentHorizontal) Points[1] = new Point(Points[1].X, Points[0].Y);
                        else Points[1] = new Point(Points[0].X, Points[1].Y);
                    }
                    if (i == count - 2)
                    {
                        if (LastSegmentHorizontal) Points[count - 2] = new Point(Points[count - 2].X, Points[count - 1].Y);
                        else Points[count - 2] = new Point(Points[count - 1].X, Points[count - 2].Y);
                    }
                }
            }
        }
        /// <summary>
        /// Builds four points that leave the origin sideways and enter the destination sideways,
        /// choosing sides by comparing the X of the two centres. Example without pins: origin
        /// bounds (0,0,100,50) and destination (200,0,100,50) give (100,25), (127,25), (173,25),
        /// (200,25). Valid pins replace the edge midpoints.
        /// </summary>
        void CreateDatabasePoints()
        {
            Points.Clear();
            Points.Add(new Point(0, 0));
            Points.Add(new Point(0, 0));
            Points.Add(new Point(0, 0));
            Points.Add(new Point(0, 0));
            Rect ro = Org.Bounds;
            Rect rd = Dst.Bounds;
            if (ro.Left + ro.Width / 2 < rd.Left + rd.Width / 2)
            {
                if (!AddFlow.HasValidOrgPin(this)) Points[0] = new Point(ro.Left + ro.Width, ro.Top + ro.Height / 2);
                else Points[0] = AddFlow.GetLinkOrgPinPoint(this);
                if (!AddFlow.HasValidDstPin(this)) Points[3] = new Point(rd.Left, rd.Top + rd.Height / 2);
                else Points[3] = AddFlow.GetLinkDstPinPoint(this);
                Points[1] = new Point(Math.Max(Points[0].X + CST, 0), Points[0].Y);
                Points[2] = new Point(Math.Max(Points[3].X - CST, 0), Points[3].Y);
            }
            else
            {
                // When the origin centre is not left of the destination centre, the sides flip:
                // the link leaves from the origin's left edge and enters at the destination's
                // right edge.
                if (!AddFlow.HasValidOrgPin(this)) Points[0] = new Point(ro.Left, ro.Top + ro.Height / 2);
                else Points[0] = AddFlow.GetLinkOrgPinPoint(this);
                if (!AddFlow.HasValidDstPin(this)) Points[3] = new Point(rd.Left + rd.Width, rd.Top + rd.Height / 2);
                else Points[3] = AddFlow.GetLinkDstPinPoint(this);
                // Math.Max clamps inner X values at 0. Example: an origin left edge at X 20 gives
                // an inner X of 0 rather than -7.
                Points[1] = new Point(Math.Max(Points[0].X - CST, 0), Points[0].Y);
                Points[2] = new Point(Math.Max(Points[3].X + CST, 0), Points[3].Y);
            }
        }
        /// <summary>
        /// Builds a four-point cubic. For two different nodes, the control points are the ends'
        /// midpoint shifted by -dist/5 and +dist/5 in both X and Y. Example: ends (0,0) and (100,0)
        /// give control points (30,-20) and (70,20).
        /// </summary>
        void CreateBezierPoints()
        {
            Points.Clear();
            Points.Add(new Point(0, 0));
            Points.Add(new Point(0, 0));
            Points.Add(new Point(0, 0));
            Points.Add(new Point(0, 0));
            if (!IsLoop)
            {
                // The first snap aims at Points[1], which is still (0,0) at this moment, so the
                // ends are snapped again once the real control points exist.
                if (!AddFlow.HasValidOrgPin(this)) SnapOrgToBounds();
                else Points[0] = AddFlow.GetLinkOrgPinPoint(this);
                if (!AddFlow.HasValidDstPin(this)) SnapDstToBounds();
                else Points[3] = AddFlow.GetLinkDstPinPoint(this);
                Point First = Points[0];
                Point Last = Points[3];
                double dx = Last.X - First.X;
                double dy = Last.Y - First.Y;
                double dist = Math.Sqrt(Math.Pow(dx, 2) + Math.Pow(dy, 2));
                Points[1] = new Point(First.X + dx / 2 - dist / 5, First.Y + dy / 2 - dist / 5);
                Points[2] = new Point(First.X + dx / 2 + dist / 5, First.Y + dy / 2 + dist / 5);
                if (!AddFlow.HasValidOrgPin(this)) SnapOrgToBounds();
                if (!AddFlow.HasValidDstPin(this)) SnapDstToBounds();
            }
            else
            {
                // For a loop both ends start at the node's centre, and the control points stand
                // beside and above the node, or below it when the node's top is less than one
                // height from 0. Example: bounds (100,100,40,20) give control points (160,90) and
                // (120,80), and the ends are then snapped toward them.
                Rect rc = Org.Bounds;
                Points[0] = GeometryPointExtractor.GetCenter(rc);
                Points[1] = new Point(rc.Right + rc.Width / 2, Points[1].Y);
                Points[2] = new Point(rc.Left + rc.Width / 2, Points[2].Y);
                if (rc.Top - rc.Height >= 0)
                {
                    Points[1] = new Point(Points[1].X, rc.Top - rc.Height / 2);
                    Points[2] = new Point(Points[2].X, rc.Top - rc.Height);
                }
                else
                {
                    Points[1] = new Point(Points[1].X, rc.Bottom + rc.Height / 2);
                    Points[2] = new Point(Points[2].X, rc.Bottom + rc.Height);
                }
                Points[3] = Points[0];
                if (!AddFlow.HasValidOrgPin(this)) SnapOrgToBounds();
                else Points[0] = AddFlow.GetLinkOrgPinPoint(this);
                if (!AddFlow.HasValidDstPin(this)) SnapDstToBounds();
                else Points[3] = AddFlow.GetLinkDstPinPoint(this);
            }
        }
        /// <summary>
        /// For different nodes, makes two points, each taken from a valid pin or snapped to the
        /// node's outline. With two points each snap aims at the other end's reference, which is
        /// the node centre when that end is computed. Under RerouteLink's forced Center modes, ends
        /// without pins therefore land on the line between the centres.
        /// </summary>
        void CreateStraightPoints()
        {
            if (!IsLoop)
            {
                Points.Clear();
                Points.Add(new Point(0, 0));
                Points.Add(new Point(0, 0));
                if (!AddFlow.HasValidOrgPin(this)) SnapOrgToBounds();
                else Points[0] = AddFlow.GetLinkOrgPinPoint(this);
                if (!AddFlow.HasValidDstPin(this)) SnapDstToBounds();
                else Points[Points.Count - 1] = AddFlow.GetLinkDstPinPoint(this);
                return;
            }
            // A loop gets four points: out from the centre, around points beside and above the
            // node (below when there is no room above), and back to the centre. Both ends are then
            // snapped toward their neighbours, using the same offsets as the loop in
            // CreateBezierPoints.
            Points.Clear();
            Points.Add(new Point(0, 0));
            Points.Add(new Point(0, 0));
            Points.Add(new Point(0, 0));
            Points.Add(new Point(0, 0));
            Rect rc = Org.Bounds;
            Points[0] = GeometryPointExtractor.GetCenter(rc);
            Points[1] = new Point(rc.Left + rc.Width + rc.Width / 2, Points[1].Y);
            Points[2] = new Point(rc.Left + rc.Width / 2, Points[2].Y);
            if (rc.Top - rc.Height >= 0)
            {
                Points[1] = new Point(Points[1].X, rc.Top - rc.Height / 2);
                Points[2] = new Point(Points[2].X, rc.Top - rc.Height);
            }
            else
            {
                Points[1] = new Point(Points[1].X, rc.Top + rc.Height + rc.Height / 2);
                Points[2] = new Point(Points[2].X, rc.Top + rc.Height + rc.Height);
            }
            Points[3] = Points[0];
            if (!AddFlow.HasValidOrgPin(this)) SnapOrgToBounds();
            else Points[0] = AddFlow.GetLinkOrgPinPoint(this);
            if (!AddFlow.HasValidDstPin(this)) SnapDstToBounds();
            else Points[Points.Count - 1] = AddFlow.GetLinkDstPinPoint(this);
        }
        /// <summary>
        /// Moves the destination end onto the node's outline, computed from the previous point and
        /// the destination centre. For a two-point route the previous point is the origin
        /// reference, which is the origin centre when that end is computed; otherwise it is
        /// Points[Count - 2]. Empty bounds put the end at the centre.
        /// </summary>
        internal void SnapDstToBounds()
        {
            Node no = Org;
            Node nd = Dst;
            // If either end is unset, the points stay unchanged.
            if (no == null || nd == null) return;
            Rect ro = no.Bounds;
            Rect rd = nd.Bounds;
            Point ptOrg = NoDefaultOrgConnectionPoint ? GeometryPointExtractor.GetCenter(ro) : Points[0];
            Point ptCenter = GeometryPointExtractor.GetCenter(rd);
            if (rd.IsEmpty)
            {
                Points[Points.Count - 1] = ptCenter;
                return;
            }
            Point ptPrevious = Points.Count == 2 ? ptOrg : Points[Points.Count - 2];
            // A node without geometry is treated as an ellipse, and its rotation angle is passed
            // to the ellipse helper.
            if (nd.Geometry == null || nd.Geometry is EllipseGeometry)
            {
                Points[Points.Count - 1] = GeometryPointExtractor.GetEllipseBorderPoint(rd, ptPrevious, ptCenter, nd.RotationAngle);
                return;
            }
            // Rectangles use the four corners of the bounds as they stand; RotationAngle is not
            // applied on this path.
            if (nd.Geometry is RectangleGeometry)
            {
                PointCollection corners = new PointCollection();
                corners.Add(new Point(rd.Left, rd.Top));
                corners.Add(new Point(rd.Right, rd.Top));
                corners.Add(new Point(rd.Right, rd.Bottom));
                corners.Add(new Point(rd.Left, rd.Bottom));
                Points[Points.Count - 1] = GeometryPointExtractor.GetPolygonBorderPoint(corners, ptPrevious, ptCenter);
                return;
            }
            // Any other shape is turned into border points by GetBorderPoints, which are rotated
            // about the centre by RotationAngle and then treated as a polygon.
            Geometry g = nd.CreateContentGeometry(nd.Geometry, nd.Bounds);
            PointCollection border = GeometryPointExtractor.GetBorderPoints(g);
            GeometryPointExtractor.RotatePoints(border, ptCenter, nd.RotationAngle);
            Points[Points.Count - 1] = GeometryPointExtractor.GetPolygonBorderPoint(border, ptPrevious, ptCenter);
        }
        /// <summary>
        /// Origin counterpart of SnapDstToBounds. It aims from Points[1], or from the destination
        /// reference on two-point routes, toward the origin centre and handles the same shape
        /// cases.
        /// </summary>
        internal void SnapOrgToBounds()
        {
            Node no = Org;
            Node nd = Dst;
            if (no == null || nd == null) return;
            Rect ro = no.Bounds;
            Rect rd = nd.Bounds;
            Point ptCenter = GeometryPointExtractor.GetCenter(ro);
            Point ptDst = NoDefaultDstConnectionPoint ? GeometryPointExtractor.GetCenter(rd) : Points[Points.Count - 1];
            if (ro.IsEmpty)
            {
                Points[0] = ptCenter;
                return;
            }
            Point ptNext = Points.Count == 2 ? ptDst : Points[1];
            if (no.Geometry == null || no.Geometry is EllipseGeometry)
            {
                Points[0] = GeometryPointExtractor.GetEllipseBorderPoint(ro, ptNext, ptCenter, no.RotationAngle);
                return;
            }
            if (no.Geometry is RectangleGeometry)
            {
                PointCollection corners = new PointCollection();
                corners.Add(new Point(ro.Left, ro.Top));
                corners.Add(new Point(ro.Right, ro.Top));
                corners.Add(new Point(ro.Right, ro.Bottom));
                corners.Add(new Point(ro.Left, ro.Bottom));
                Points[0] = GeometryPointExtractor.GetPolygonBorderPoint(corners, ptNext, ptCenter);
                return;
            }
            Geometry g = no.CreateContentGeometry(no.Geometry, no.Bounds);
            PointCollection border = GeometryPointExtractor.GetBorderPoints(g);
            GeometryPointExtractor.RotatePoints(border, ptCenter, no.RotationAngle);
            Points[0] = GeometryPointExtractor.GetPolygonBorderPoint(border, ptNext, ptCenter);
        }
        /// <summary>
        /// Edits a four-point route so its end segments stay horizontal. Moving an end drags its
        /// neighbour to the same Y while keeping their horizontal gap; moving an inner point
        /// changes only its X. Example: with the origin at (100,25) and Points[1] at (127,25),
        /// moving the origin to (110,40) puts Points[1] at (137,40). Indices outside 0 to 3 do
        /// nothing.
        /// </summary>
        internal void MoveControlPoint(Point pt, int index)
        {
            PointCollection pts = Points;
            double dx;
            switch (index)
            {
                case 0:
                    dx = pts[1].X - pts[0].X;
                    pts[0] = pt;
                    pts[1] = new Point(pts[0].X + dx, pt.Y);
                    break;
                case 1:
                    pts[1] = new Point(pt.X, pts[1].Y);
                    break;
                case 2:
                    pts[2] = new Point(pt.X, pts[2].Y);
                    break;
                case 3:
                    dx = pts[2].X - pts[3].X;
                    pts[3] = pt;
                    pts[2] = new Point(pts[3].X + dx, pt.Y);
                    break;
            }
        }
        /// <summary>
        /// Drag counterpart of SetPointAt, with no connection-point checks, no style test and no
        /// AdjustOrthoEnds call. The first two and last two points are stored here, and their end
        /// partners are adjusted by style. Interior points are stored only by PropagatePointMove,
        /// which handles Orthogonal and HV styles.
        /// </summary>
        internal void MovePointAt(Point pt, int index)
        {
            PointCollection pts = Points;
            int count = pts.Count;
            if (index <= 1)
            {
                pts[index] = pt;
                if (index == 1)
                {
                    switch (LineStyle)
                    {
                        case LineStyle.VH:
                            pts[0] = new Point(pt.X, pts[0].Y);
                            pts[2] = new Point(pts[2].X, pt.Y);
                            break;
                        case LineStyle.VHV:
                        case LineStyle.VHVH:
                        case LineStyle.VHVHV:
                        case LineStyle.VHVHVH:
                        case LineStyle.VHVHVHV:
                            pts[0] = new Point(pt.X, pts[0].Y);
                            break;
                        case LineStyle.HV:
                            pts[0] = new Point(pts[0].X, pt.Y);
                            pts[2] = new Point(pt.X, pts[2].Y);
                            break;
                        case LineStyle.HVH:
                        case LineStyle.HVHV:
                        case LineStyle.HVHVH:
                        case LineStyle.HVHVHV:
                        case LineStyle.HVHVHVH:
                            pts[0] = new Point(pts[0].X, pt.Y);
                            break;
                    }
                }
            }
            else if (index >= count - 2)
            {
                pts[index] = pt;
                if (index == count - 2)
                {
                    switch (LineStyle)
                    {
                        case LineStyle.HV:
                        case LineStyle.VHV:
                        case LineStyle.HVHV:
                        case LineStyle.VHVHV:
                        case LineStyle.HVHVHV:
                        case LineStyle.VHVHVHV:
                            pts[count - 1] = new Point(pt.X, pts[count - 1].Y);
                            break;
                        case LineStyle.VH:
                        case LineStyle.HVH:
                        case LineStyle.VHVH:
                        case LineStyle.HVHVH:
                        case LineStyle.VHVHVH:
                        case LineStyle.HVHVHVH:
                            pts[count - 1] = new Point(pts[count - 1].X, pt.Y);
                            break;
                    }
                }
            }
            PropagatePointMove(pt, index);
        }
        /// <summary>
        /// Keeps Orthogonal and HV routes of more than three points axis-aligned after a point
        /// moves. With a horizontal first segment, a segment starting at an even index is
        /// horizontal. Moving an interior point therefore moves its vertical neighbour's shared
        /// point in X and its horizontal neighbour's in Y. Moving Points[1] or Points[Count - 2]
        /// instead slides the whole segment shared with the inner neighbour sideways.
        /// </summary>
        internal void PropagatePointMove(Point pt, int index)
        {
            int count = Points.Count;
            if (LineStyle == LineStyle.Orthogonal)
            {
                // Orthogonal routes of three points or fewer are left as they are.
                if (count <= 3) return;
                if (IsFirstSegmentHorizontal)
                {
                    if (index == 0)
                    {
                        Points[0] = pt;
                        Points[1] = new Point(Points[1].X, pt.Y);
                    }
                    else if (index == 1)
                    {
                        Points[1] = new Point(pt.X, Points[1].Y);
                        Points[2] = new Point(pt.X, Points[2].Y);
                    }
                    else if (index == count - 1)
                    {
                        if (count % 2 == 0)
                        {
                            Points[count - 1] = pt;
                            Points[count - 2] = new Point(Points[count - 2].X, pt.Y);
                        }
                        else Points[count - 2] = new Point(pt.X, Points[count - 2].Y);
                    }
                    else if (index == count - 2)
                    {
                        if (count % 2 == 0)
                        {
                            Points[count - 3] = new Point(pt.X, Points[count - 3].Y);
                            Points[count - 2] = new Point(pt.X, Points[count - 2].Y);
                        }
                        else
                        {
                            Points[count - 3] = new Point(Points[count - 3].X, pt.Y);
                            Points[count - 2] = new Point(Points[count - 2].X, pt.Y);
                        }
                    }
                    else
                    {
                        // Interior example with a horizontal first segment: moving index 2 to
                        // (70,40) sets Points[1].X to 70, because segment 1 is vertical, and
                        // Points[3].Y to 40, because segment 2 is horizontal.
                        Points[index] = pt;
                        if (index % 2 == 0)
                        {
                            Points[index - 1] = new Point(pt.X, Points[index - 1].Y);
                            Points[index + 1] = new Point(Points[index + 1].X, pt.Y);
                        }
                        else
                        {
                            Points[index - 1] = new Point(Points[index - 1].X, pt.Y);
                            Points[index + 1] = new Point(pt.X, Points[index + 1].Y);
                        }
                    }
                }
                else
                {
                    // With a vertical first segment every axis swaps: the same positions use Y
                    // where the horizontal case used X, and X where it used Y.
                    if (index == 0)
                    {
                        Points[0] = pt;
                        Points[1] = new Point(pt.X, Points[1].Y);
                    }
                    else if (index == 1)
                    {
                        Points[1] = new Point(Points[1].X, pt.Y);
                        Points[2] = new Point(Points[2].X, pt.Y);
                    }
                    else if (index == count - 1)
                    {
                        if (count % 2 == 0) Points[count - 2] = new Point(pt.X, Points[count - 2].Y);
                        else Points[count - 2] = new Point(Points[count - 2].X, pt.Y);
                        Points[count - 1] = pt;
                    }
                    else if (index == count - 2)
                    {
                        if (count % 2 == 0)
                        {
                            Points[count - 3] = new Point(Points[count - 3].X, pt.Y);
                            Points[count - 2] = new Point(Points[count - 2].X, pt.Y);
                        }
                        else
                        {
                            Points[count - 3] = new Point(pt.X, Points[count - 3].Y);
                            Points[count - 2] = new Point(pt.X, Points[count - 2].Y);
                        }
                    }
                    else
                    {
                        Points[index] = pt;
                        if (index % 2 == 0)
                        {
                            Points[index - 1] = new Point(Points[index - 1].X, pt.Y);
                            Points[index + 1] = new Point(pt.X, Points[index + 1].Y);
                        }
                        else
                        {
                            Points[index - 1] = new Point(pt.X, Points[index - 1].Y);
                            Points[index + 1] = new Point(Points[index + 1].X, pt.Y);
                        }
                    }
                }
                return;
            }
            // HV and VH styles follow the same rules, with the first segment's axis taken from the
            // style name. Unlike the Orthogonal branch, this branch never writes the end points
            // themselves, since both callers have already stored them.
            switch (LineStyle)
            {
                case LineStyle.HV:
                case LineStyle.HVH:
                case LineStyle.HVHV:
                case LineStyle.HVHVH:
                case LineStyle.HVHVHV:
                case LineStyle.HVHVHVH:
                    if (count > 3)
                    {
                        if (index == 0)
                        {
                            Points[1] = new Point(Points[1].X, pt.Y);
                        }
                        else if (index == 1)
                        {
                            Points[1] = new Point(pt.X, Points[1].Y);
                            Points[2] = new Point(pt.X, Points[2].Y);
                        }
                        else if (index == count - 1)
                        {
                            if (count % 2 == 0) Points[count - 2] = new Point(Points[count - 2].X, pt.Y);
                            else Points[count - 2] = new Point(pt.X, Points[count - 2].Y);
                        }
                        else if (index == count - 2)
                        {
                            if (count % 2 == 0)
                            {
                                Points[count - 3] = new Point(pt.X, Points[count - 3].Y);
                                Points[count - 2] = new Point(pt.X, Points[count - 2].Y);
                            }
                            else
                            {
                                Points[count - 3] = new Point(Points[count - 3].X, pt.Y);
                                Points[count - 2] = new Point(Points[count - 2].X, pt.Y);
                            }
                        }
                        else
                        {
                            Points[index] = pt;
                            if (index % 2 == 0)
                            {
                                Points[index - 1] = new Point(pt.X, Points[index - 1].Y);
                                Points[index + 1] = new Point(Points[index + 1].X, pt.Y);
                            }
                            else
                            {
                                Points[index - 1] = new Point(Points[index - 1].X, pt.Y);
                                Points[index + 1] = new Point(pt.X, Points[index + 1].Y);
                            }
                        }
                    }
                    break;
                case LineStyle.VH:
                case LineStyle.VHV:
                case LineStyle.VHVH:
                case LineStyle.VHVHV:
                case LineStyle.VHVHVH:
                case LineStyle.VHVHVHV:
                    if (count > 3)
                    {
                        if (index == 0)
                        {
                            Points[1] = new Point(pt.X, Points[1].Y);
                        }
                        else if (index == 1)
                        {
                            Points[1] = new Point(Points[1].X, pt.Y);
                            Points[2] = new Point(Points[2].X, pt.Y);
                        }
                        else if (index == count - 1)
                        {
                            if (count % 2 == 0) Points[count - 2] = new Point(pt.X, Points[count - 2].Y);
                            else Points[count - 2] = new Point(Points[count - 2].X, pt.Y);
                        }
                        else if (index == count - 2)
                        {
                            if (count % 2 == 0)
                            {
                                Points[count - 3] = new Point(Points[count - 3].X, pt.Y);
                                Points[count - 2] = new Point(Points[count - 2].X, pt.Y);
                            }
                            else
                            {
                                Points[count - 3] = new Point(pt.X, Points[count - 3].Y);
                                Points[count - 2] = new Point(pt.X, Points[count - 2].Y);
                            }
                        }
                        else
                        {
                            Points[index] = pt;
                            if (index % 2 == 0)
                            {
                                Points[index - 1] = new Point(Points[index - 1].X, pt.Y);
                                Points[index + 1] = new Point(pt.X, Points[index + 1].Y);
                            }
                            else
                            {
                                Points[index - 1] = new Point(pt.X, Points[index - 1].Y);
                                Points[index + 1] = new Point(Points[index + 1].X, pt.Y);
                            }
                        }
                    }
                    break;
            }
        }
        /// <summary>
        /// Replaces Points with a new array laid out for the HV style. Each end is represented by a
        /// rectangle: the node's bounds when the end is computed, or a zero-size rectangle at the
        /// stored point, so its edges and centre are that point. po and pd are the centres. Only HV
        /// styles assign p, so callers call this only for those.
        /// </summary>
        internal void BuildAnchoredPoints()
        {
            Rect ro, rd;
            if (!NoDefaultOrgConnectionPoint) ro = new Rect(Points[0], Points[0]);
            else ro = Org.Bounds;
            if (!NoDefaultDstConnectionPoint) rd = new Rect(Points[Points.Count - 1], Points[Points.Count - 1]);
            else rd = Dst.Bounds;
            Point po = GeometryPointExtractor.GetCenter(ro);
            Point pd = GeometryPointExtractor.GetCenter(rd);
            Point[] p = null;
            switch (LineStyle)
            {
                // VH leaves the origin at its bottom or top centre, facing the destination
                // vertically, and enters the destination's left or right edge at its centre Y.
                // Example: origin (0,0,100,50) and destination (200,100,100,50) give (50,50),
                // (50,125), (200,125).
                case LineStyle.VH:
                    p = new Point[3];
                    p[0].X = po.X;
                    p[0].Y = pd.Y > po.Y ? ro.Bottom : ro.Top;
                    p[2].X = pd.X > po.X ? rd.Left : rd.Right;
                    p[2].Y = pd.Y;
                    p[1].X = p[0].X;
                    p[1].Y = p[2].Y;
                    break;
                // HV mirrors VH: it leaves by the origin's left or right edge at its centre Y and
                // enters the destination at its top or bottom centre. The corner takes the
                // destination's X and the origin's Y.
                case LineStyle.HV:
                    p = new Point[3];
                    p[0].X = pd.X > po.X ? ro.Right : ro.Left;
                    p[0].Y = po.Y;
                    p[2].X = pd.X;
                    p[2].Y = pd.Y > po.Y ? rd.Top : rd.Bottom;
                    p[1].X = p[2].X;
                    p[1].Y = p[0].Y;
                    break;
                // Four points. The middle horizontal lies halfway between the nodes when the
                // destination lies wholly below or above the origin. Otherwise it runs one
                // destination height beyond the edge it enters, with values above clamped at 0.
                // Example: origin (0,0,100,50) and destination (200,100,100,50) give (50,50),
                // (50,75), (250,75), (250,100).
                case LineStyle.VHV:
                    p = new Point[4];
                    p[0].X = po.X;
                    p[3].X = pd.X;
                    p[1].X = p[0].X;
                    p[2].X = p[3].X;
                    if (rd.Bottom > ro.Bottom)
                    {
                        p[0].Y = ro.Bottom;
                        if (rd.Top > ro.Bottom)
                        {
                            p[3].Y = rd.Top;
                            p[1].Y = (p[0].Y + p[3].Y) / 2;
                        }
                        else
                        {
                            p[3].Y = rd.Bottom;
                            p[1].Y = p[3].Y + rd.Height;
                        }
                    }
                    else
                    {
                        p[0].Y = ro.Top;
                        if (rd.Bottom < ro.Top)
                        {
                            p[3].Y = rd.Bottom;
                            p[1].Y = (p[0].Y + p[3].Y) / 2;
                        }
                        else
                        {
                            p[3].Y = rd.Top;
                            p[1].Y = Math.Max(0, p[3].Y - rd.Height);
                        }
                    }
                    p[2].Y = p[1].Y;
                    break;
                // Horizontal counterpart of VHV. The middle vertical lies halfway between the
                // nodes when they do not overlap horizontally, and otherwise one destination width
                // beyond the entered edge. Both ends keep their own centre's Y.
                case LineStyle.HVH:
                    p = new Point[4];
                    if (rd.Right > ro.Right)
                    {
                        p[0].X = ro.Right;
                        if (rd.Left > ro.Right)
                        {
                            p[3].X = rd.Left;
                            p[1].X = (p[0].X + p[3].X) / 2;
                        }
                        else
                        {
                            p[3].X = rd.Right;
                            p[1].X = p[3].X + rd.Width;
                        }
                    }
                    else
                    {
                        p[0].X = ro.Left;
                        if (rd.Right < ro.Left)
                        {
                            p[3].X = rd.Right;
                            p[1].X = (p[0].X + p[3].X) / 2;
                        }
                        else
                        {
                            p[3].X = rd.Left;
                            p[1].X = Math.Max(0, p[3].X - rd.Width);
                        }
                    }
                    p[2].X = p[1].X;
                    p[0].Y = po.Y;
                    p[3].Y = pd.Y;
                    p[1].Y = p[0].Y;
                    p[2].Y = p[3].Y;
                    break;
                // Five points routed through the midpoint between the ends. A last corner that
                // would fall inside the destination is pushed one destination width out past the
                // entered edge. A first corner inside the origin is pushed one origin height
                // beyond the exit edge, and the middle points follow so segments stay
                // axis-aligned. Values toward the left or top are clamped at 0.
                case LineStyle.VHVH:
                    p = new Point[5];
                    p[0].X = po.X;
                    p[0].Y = pd.Y > po.Y ? ro.Bottom : ro.Top;
                    p[4].X = pd.X > po.X ? rd.Left : rd.Right;
                    p[4].Y = pd.Y;
                    p[1].X = p[0].X;
                    p[1].Y = (p[0].Y + p[4].Y) / 2;
                    p[2].X = (p[0].X + p[4].X) / 2;
                    p[2].Y = p[1].Y;
                    p[3].X = p[2].X;
                    p[3].Y = p[4].Y;
                    if (rd.Contains(p[3]))
                    {
                        if (p[4].X == rd.Right)
                        {
                            p[3].X = p[4].X + rd.Width;
                        }
                        else p[3].X = Math.Max(0, p[4].X - rd.Width);
                        p[2].X = p[3].X;
                    }
                    if (ro.Contains(p[1]))
                    {
                        if (p[0].Y == ro.Bottom)
                        {
                            p[1].Y = p[0].Y + ro.Height;
                        }
                        else p[1].Y = Math.Max(0, p[0].Y - ro.Height);
                        p[2].Y = p[1].Y;
                    }
                    break;
                // Same idea as VHVH with the axes swapped: the last corner is pushed a destination
                // height out, and the first corner an origin width out.
                case LineStyle.HVHV:
                    p = new Point[5];
                    p[0].X = pd.X > po.X ? ro.Right : ro.Left;
                    p[0].Y = po.Y;
                    p[4].X = pd.X;
                    p[4].Y = pd.Y > po.Y ? rd.Top : rd.Bottom;
                    p[1].X = (p[0].X + p[4].X) / 2;
                    p[1].Y = p[0].Y;
                    p[2].X = p[1].X;
                    p[2].Y = (p[0].Y + p[4].Y) / 2;
                    p[3].X = p[4].X;
                    p[3].Y = p[2].Y;
                    if (rd.Contains(p[3]))
                    {
                        if (p[4].Y == rd.Bottom)
                        {
                            p[3].Y = p[4].Y + rd.Height;
                        }
                        else p[3].Y = Math.Max(0, p[4].Y - rd.Height);
                        p[2].Y = p[3].Y;
                    }
                    if (ro.Contains(p[1]))
                    {
                        if (p[0].X == ro.Right)
                        {
                            p[1].X = p[0].X + ro.Width;
                        }
                        else p[1].X = Math.Max(0, p[0].X - ro.Width);
                        p[2].X = p[1].X;
                    }
                    break;
                // Six points. The route leaves the origin on the side facing away from the
                // destination and enters the destination from its far side. p[1] is one origin
                // height above the exit point (clamped at 0), p[4] one destination height below
                // the entry point, and the middle vertical runs at the average X of the end
                // points.
                case LineStyle.VHVHV:
                    p = new Point[6];
                    p[0].X = po.X;
                    p[0].Y = pd.Y > po.Y ? ro.Top : ro.Bottom;
                    p[5].X = pd.X;
                    p[5].Y = pd.Y > po.Y ? rd.Bottom : rd.Top;
                    p[1].X = p[0].X;
                    p[1].Y = Math.Max(0, p[0].Y - ro.Height);
                    p[2].X = (p[0].X + p[5].X) / 2;
                    p[2].Y = p[1].Y;
                    p[4].X = p[5].X;
                    p[4].Y = p[5].Y + rd.Height;
                    p[3].X = p[2].X;
                    p[3].Y = p[4].Y;
                    break;
                // Horizontal counterpart of VHVHV. p[1] is one origin width left of the exit
                // (clamped at 0), p[4] one destination width right of the entry, and the middle
                // horizontal runs at the average Y of the end points.
                case LineStyle.HVHVH:
                    p = new Point[6];
                    p[0].Y = po.Y;
                    p[0].X = pd.X > po.X ? ro.Left : ro.Right;
                    p[5].Y = pd.Y;
                    p[5].X = pd.X > po.X ? rd.Right : rd.Left;
                    p[1].Y = p[0].Y;
                    p[1].X = Math.Max(0, p[0].X - ro.Width);
                    p[2].Y = (p[0].Y + p[5].Y) / 2;
                    p[2].X = p[1].X;
                    p[4].Y = p[5].Y;
                    p[4].X = p[5].X + rd.Width;
                    p[3].Y = p[2].Y;
                    p[3].X = p[4].X;
                    break;
                // Seven points. p[1] is one origin height above the exit (clamped at 0). p[5] is
                // one destination width right of the entry, and p[4] one destination height below
                // p[5]. The middle vertical runs at the average X of the two centres.
                case LineStyle.VHVHVH:
                    p = new Point[7];
                    p[0].X = po.X;
                    p[0].Y = pd.Y > po.Y ? ro.Top : ro.Bottom;
                    p[6].X = pd.X > po.X ? rd.Right : rd.Left;
                    p[6].Y = pd.Y;
                    p[1].X = p[0].X;
                    p[1].Y = Math.Max(0, p[0].Y - ro.Height);
                    p[5].X = p[6].X + rd.Width;
                    p[5].Y = p[6].Y;
                    p[2].X = (po.X + pd.X) / 2;
                    p[2].Y = p[1].Y;
                    p[4].X = p[5].X;
                    p[4].Y = p[5].Y + rd.Height;
                    p[3].X = p[2].X;
                    p[3].Y = p[4].Y;
                    break;
                // Seven points. p[1] is one origin width right of the exit. p[5] is one
                // destination height below the entry, and p[4] one destination width right of
                // p[5]. The middle horizontal runs at the average Y of the two centres.
                case LineStyle.HVHVHV:
                    p = new Point[7];
                    p[0].X = pd.X > po.X ? ro.Right : ro.Left;
                    p[0].Y = po.Y;
                    p[6].X = pd.X;
                    p[6].Y = pd.Y > po.Y ? rd.Bottom : rd.Top;
                    p[1].X = p[0].X + ro.Width;
                    p[1].Y = p[0].Y;
                    p[5].X = p[6].X;
                    p[5].Y = p[6].Y + rd.Height;
                    p[2].X = p[1].X;
                    p[2].Y = (po.Y + pd.Y) / 2;
                    p[4].X = p[5].X + rd.Width;
                    p[4].Y = p[5].Y;
                    p[3].X = p[4].X;
                    p[3].Y = p[2].Y;
                    break;
                // Eight points. The route goes one origin height above the exit, then one origin
                // width left (both clamped at 0), then vertically to the centres' average Y. It
                // then crosses to one destination width right of p[6], which lies one destination
                // height below the entry.
                case LineStyle.VHVHVHV:
                    p = new Point[8];
                    p[0].X = po.X;
                    p[0].Y = pd.Y > po.Y ? ro.Top : ro.Bottom;
                    p[1].X = p[0].X;
                    p[1].Y = Math.Max(0, p[0].Y - ro.Height);
                    p[2].X = Math.Max(0, p[1].X - ro.Width);
                    p[2].Y = p[1].Y;
                    p[7].Y = pd.Y > po.Y ? rd.Bottom : rd.Top;
                    p[7].X = pd.X;
                    p[6].X = p[7].X;
                    p[6].Y = p[7].Y + rd.Height;
                    p[5].X = p[6].X + rd.Width;
                    p[5].Y = p[6].Y;
                    p[3].X = p[2].X;
                    p[3].Y = (po.Y + pd.Y) / 2;
                    p[4].X = p[5].X;
                    p[4].Y = (po.Y + pd.Y) / 2;
                    break;
                // Eight points with the axes swapped. p[1] is one origin width left of the exit,
                // and p[2] one origin height above that (both clamped at 0). A horizontal at that
                // height reaches the centres' average X, then a vertical reaches p[5], which lies
                // one destination height below p[6], itself one destination width right of the
                // entry.
                case LineStyle.HVHVHVH:
                    p = new Point[8];
                    p[0].Y = po.Y;
                    p[0].X = pd.X > po.X ? ro.Left : ro.Right;
                    p[1].Y = p[0].Y;
                    p[1].X = Math.Max(0, p[0].X - ro.Width);
                    p[2].Y = Math.Max(0, p[1].Y - ro.Height);
                    p[2].X = p[1].X;
                    p[7].X = pd.X > po.X ? rd.Right : rd.Left;
                    p[7].Y = pd.Y;
                    p[6].Y = p[7].Y;
                    p[6].X = p[7].X + rd.Width;
                    p[5].Y = p[6].Y + rd.Height;
                    p[5].X = p[6].X;
                    p[3].Y = p[2].Y;
                    p[3].X = (po.X + pd.X) / 2;
                    p[4].Y = p[5].Y;
                    p[4].X = (po.X + pd.X) / 2;
                    break;
            }
            // The array becomes a brand-new collection, so an outside reference to the previous
            // Points object no longer follows the route.
            Points = new PointCollection(p);
        }
        /// <summary>
        /// Copies appearance and behaviour from a template, but not its ends, pins or captions. The
        /// copy gets an empty caption list, its own clones of the arrow geometries and a new point
        /// collection holding the template's point values. A null template applies fixed defaults
        /// instead. Values go through the property setters, so their change checks and Refresh
        /// calls run here too.
        /// </summary>
        internal void CopyFrom(Link link)
        {
            if (link != null)
            {
                OrthoMargin = link.OrthoMargin;
                LineStyle = link.LineStyle;
                TextPlacementMode = link.TextPlacementMode;
                Fill = link.Fill;
                Stroke = link.Stroke;
                StrokeThickness = link.StrokeThickness;
                BackMode = link.BackMode;
                DashStyle = link.DashStyle;
                Foreground = link.Foreground;
                FontFamily = link.FontFamily;
                FontSize = link.FontSize;
                FontStyle = link.FontStyle;
                FontStretch = link.FontStretch;
                FontWeight = link.FontWeight;
                FontUnderline = link.FontUnderline;
                FontStrikethrough = link.FontStrikethrough;
                JumpSize = link.JumpSize;
                RoundedCornerSize = link.RoundedCornerSize;
                Text = link.Text;
                Tooltip = link.Tooltip;
                IsStretchable = link.IsStretchable;
                IsOrientedText = link.IsOrientedText;
                IsHitTestVisible = link.IsHitTestVisible;
                IsSelectable = link.IsSelectable;
                IsAdjustDst = link.IsAdjustDst;
                IsAdjustOrg = link.IsAdjustOrg;
                // Freezable.Clone gives the new link its own geometry objects, so later changes to
                // the template's arrows do not reach it.
                ArrowGeometryDst = link.ArrowGeometryDst == null ? null : link.ArrowGeometryDst.Clone();
                ArrowGeometryOrg = link.ArrowGeometryOrg == null ? null : link.ArrowGeometryOrg.Clone();
                ArrowGeometryMid = link.ArrowGeometryMid == null ? null : link.ArrowGeometryMid.Clone();
                Captions = new List<Caption>();
                if (link.Points != null)
                {
                    // Point is a value type, so each Add copies the coordinates, and the two
                    // links' routes can change independently.
                    Points = new PointCollection();
                    foreach (Point Pt in link.Points) Points.Add(Pt);
                }
            }
            else
            {
                // Defaults for a link without a template. Dash style and font settings are not
                // assigned on this path.
                OrthoMargin = 30;
                LineStyle = LineStyle.Polyline;
                TextPlacementMode = TextPlacementMode.MiddleLine;
                Fill = Brushes.White;
                Stroke = Brushes.Black;
                StrokeThickness = 1;
                BackMode = BackMode.Transparent;
                RoundedCornerSize = 0;
                JumpSize = 3;
                IsStretchable = true;
                IsOrientedText = true;
                IsHitTestVisible = true;
                IsSelectable = true;
                IsAdjustDst = false;
                IsAdjustOrg =false;
                Text = null;
                Tooltip = null;
                Captions = new List<Caption>();
                Points = new PointCollection();
            }
        }
        internal void UpdateBounds()
        {
            // Grows a zero-size rectangle at the first point to cover each further point, so at
            // least one point is needed. Example: (10,20), (0,5), (30,8) give the rectangle from
            // (0,5) to (30,20).
            Rect Bounds = new Rect(Points[0], Points[0]);
            for (int i = 1; i < Points.Count; i++)
            {
                double left = Math.Min(Bounds.Left, Points[i].X);
                double top = Math.Min(Bounds.Top, Points[i].Y);
                double right = Math.Max(Bounds.Right, Points[i].X);
                double bottom = Math.Max(Bounds.Bottom, Points[i].Y);
                Bounds = new Rect(new Point(Math.Min(left, right), Math.Min(top, bottom)), new Point(Math.Max(left, right), Math.Max(top, bottom)));
            }
            this.Bounds = Bounds;
        }
        /// <summary>
        /// Returns a transformed copy of g aligned with the direction from Pt1 to Pt2. The copy is
        /// shifted up by half its height to straddle the X axis, rotated to the direction's angle,
        /// then moved so its point at x = width lands on Pt2; for a shape spanning x from 0 to
        /// width, that point is the tip. Example: a 10 × 6 shape with Pt1 (0,0) and Pt2 (100,0) is
        /// shifted by (0,-3), not rotated, and moved by (90,0), covering x from 90 to 100. A null g
        /// returns null.
        /// </summary>
        internal static Geometry TransformArrow(Geometry g, Point Pt1, Point Pt2)
        {
            if (g == null) return null;
            Vector diff = Pt2 - Pt1; diff.Normalize();
            // sinx and cosy are the unit direction's X and negated Y, so the final translation is
            // Pt2 minus the width times the direction.
            double sinx = diff.X; double cosy = -diff.Y;
            Geometry _g = g.Clone();
            TransformGroup tf = new TransformGroup();
            tf.Children.Add(new TranslateTransform(0, -_g.Bounds.Height / 2));
            tf.Children.Add(new RotateTransform(Math.Atan2(diff.Y, diff.X) * 180.0 / Math.PI));
            double a = _g.Bounds.Width;
            tf.Children.Add(new TranslateTransform(Pt2.X - a * sinx, Pt2.Y + a * cosy));
            _g.Transform = tf;
            return _g;
        }
        /// <summary>
        /// Orders crossings by squared distance from (0, 0), truncated to int; GetPathForLinkJumps
        /// first shifts points so (0, 0) is the segment start. Example: (3,4) gives 25 and
        /// (0.5,0.5) gives 0. Squared distances that truncate to the same integer compare equal,
        /// and Array.Sort does not keep the order of equal entries.
        /// </summary>
        private class PointDistanceComparer : IComparer<LinkSegmentPoint>
        {
            public int Compare(LinkSegmentPoint I1, LinkSegmentPoint I2)
            {
                Point P1 = I1.Point;
                Point P2 = I2.Point;
                int E1 = (int)(P1.X * P1.X + P1.Y * P1.Y);
                int E2 = (int)(P2.X * P2.X + P2.Y * P2.Y);
                if (E1 < E2) return -1;
                if (E1 > E2) return 1;
                return 0;
            }
        }
    }
}
