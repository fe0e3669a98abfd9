namespace Norritia.WPF.Flow
{
    /// <summary>
    /// The set of items a hit test looks at
    /// </summary>
    public enum ItemSet
    {
        /// <summary>
        /// Every item
        /// </summary>
        Items,
        /// <summary>
        /// Only the items whose IsSelectable is true
        /// </summary>
        SelectableItems
    }

    /// <summary>
    /// How a link end is connected to its node
    /// </summary>
    public enum ConnectionMode
    {
        /// <summary>
        /// The end is aimed at the centre of the node and cut at its border
        /// </summary>
        Center,
        /// <summary>
        /// The end is placed on a pin of the node
        /// </summary>
        Pin,
        /// <summary>
        /// The link decides: the end is kept where it is when the link allows it (IsAdjustOrg,
        /// IsAdjustDst), otherwise it behaves as Center
        /// </summary>
        LinkDecision
    }

    /// <summary>
    /// Styles of the line of a link. The HV and VH names give the direction of each segment in
    /// order: HV is a horizontal segment followed by a vertical one.
    /// </summary>
    public enum LineStyle
    {
        Polyline,
        Bezier,
        Spline,
        Database,
        Orthogonal,
        HV,
        VH,
        HVH,
        VHV,
        HVHV,
        VHVH,
        HVHVH,
        VHVHV,
        HVHVHV,
        VHVHVH,
        HVHVHVH,
        VHVHVHV
    }

    /// <summary>
    /// Where the text of a link is drawn
    /// </summary>
    public enum TextPlacementMode
    {
        /// <summary>
        /// At the middle of the middle segment
        /// </summary>
        MiddleLine,
        /// <summary>
        /// At half the length of the drawn path
        /// </summary>
        MiddlePath
    }

    /// <summary>
    /// Position of the text inside a node or a caption
    /// </summary>
    public enum TextPosition
    {
        LeftTop,
        LeftMiddle,
        LeftBottom,
        CenterTop,
        CenterMiddle,
        CenterBottom,
        RightTop,
        RightMiddle,
        RightBottom
    }

    /// <summary>
    /// Position of the image inside a node or a caption
    /// </summary>
    public enum ImagePosition
    {
        LeftTop,
        LeftMiddle,
        LeftBottom,
        CenterTop,
        CenterMiddle,
        CenterBottom,
        RightTop,
        RightMiddle,
        RightBottom
    }

    /// <summary>
    /// Which edge of its owner a caption is docked to
    /// </summary>
    public enum DockStyle
    {
        None,
        Top,
        Bottom,
        Left,
        Right,
        Fill
    }

    /// <summary>
    /// Background of the text of a link
    /// </summary>
    public enum BackMode
    {
        /// <summary>
        /// The line shows through the text
        /// </summary>
        Transparent,
        /// <summary>
        /// The text is drawn over a white box
        /// </summary>
        Opaque
    }

    /// <summary>
    /// Kinds of errors raised by the Error event
    /// </summary>
    public enum ErrorEventType
    {
        /// <summary>
        /// The destination node does not accept incoming links
        /// </summary>
        IncomingLinkError,
        /// <summary>
        /// The origin node does not accept outgoing links
        /// </summary>
        OutgoingLinkError,
        /// <summary>
        /// A reflexive link is not allowed
        /// </summary>
        ReflexiveError,
        /// <summary>
        /// A second link between the same nodes is not allowed
        /// </summary>
        MultilinkError
    }

    /// <summary>
    /// Codes of the undo/redo actions
    /// </summary>
    public enum Action
    {
        None,
        NodeAdd,
        NodeRemove,
        CaptionAdd,
        CaptionRemove,
        LinkAdd,
        LinkRemove,
        ItemLayout,
        NodeRotate,
        LinkStretch,
        Org,
        Dst,
        PinOrgIndex,
        PinDstIndex,
        Reverse,
        LineStyle,
        InPlaceTextEdition,
        Owner,
        ZOrder,
        DeleteSel
    }

    /// <summary>
    /// How the control places the elements put in its Children
    /// </summary>
    public enum LayoutMode
    {
        /// <summary>
        /// At their Canvas.Left and Canvas.Top, as a Canvas does
        /// </summary>
        None,
        /// <summary>
        /// In one row, from left to right, centred vertically
        /// </summary>
        Horizontal
    }
}
