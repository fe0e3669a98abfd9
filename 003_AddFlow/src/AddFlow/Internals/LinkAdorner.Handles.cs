using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Media;

namespace AddFlow.Internals
{
    using Norritia.WPF.Flow;

    internal partial class LinkAdorner
    {
        /// <summary>
        /// Size of a handle on the screen, in pixels
        /// </summary>
        private const double HandleSize = 7;

        /// <summary>
        /// Builds one stretch handle on each point of the link.
        /// </summary>
        private void CreateHandles(AddFlow flow)
        {
            this.listThumbs = new List<Thumb>();
            if (this.currentLink.Points == null)
                return;
            for (int i = 0; i < this.currentLink.Points.Count; i++)
            {
                Thumb thumb = new Thumb();
                if (flow.StretchHandleStyle != null)
                    thumb.Style = flow.StretchHandleStyle;
                // The adorner is drawn at the control's zoom, so the size is divided by it.
                thumb.Width = HandleSize / flow.Zoom;
                thumb.Height = HandleSize / flow.Zoom;
                thumb.DragStarted += this.HandleBeginStretch;
                thumb.DragDelta += this.HandleStretch;
                thumb.DragCompleted += this.HandleEndStretch;
                this.adornerCanvas.Children.Add(thumb);
                this.listThumbs.Add(thumb);
            }
            Reposition(flow);
        }

        /// <summary>
        /// Returns the centre of a handle, in diagram coordinates
        /// </summary>
        private Point HandleCenter(Thumb thumb)
        {
            return new Point(Canvas.GetLeft(thumb) + thumb.Width / 2, Canvas.GetTop(thumb) + thumb.Height / 2);
        }

        /// <summary>
        /// Places the handles on the points of the link; when the number of points has changed,
        /// the handles are built again.
        /// </summary>
        internal void Reposition(AddFlow flow)
        {
            PointCollection points = this.currentLink.Points;
            if (points == null)
                return;
            if (this.listThumbs.Count != points.Count)
            {
                foreach (Thumb thumb in this.listThumbs)
                {
                    thumb.DragStarted -= this.HandleBeginStretch;
                    thumb.DragDelta -= this.HandleStretch;
                    thumb.DragCompleted -= this.HandleEndStretch;
                    this.adornerCanvas.Children.Remove(thumb);
                }
                CreateHandles(flow);
                return;
            }
            for (int i = 0; i < points.Count; i++)
            {
                Thumb thumb = this.listThumbs[i];
                Canvas.SetLeft(thumb, points[i].X - thumb.Width / 2);
                Canvas.SetTop(thumb, points[i].Y - thumb.Height / 2);
            }
        }

        /// <summary>
        /// Begins a stretch from a handle: an end handle moves an end of the link (which may then
        /// go to another node), another handle moves a point. The stretch takes place when the
        /// control and the link allow it and no SelectedLinkStretching handler cancels it.
        /// </summary>
        private void BeginStretch(AddFlow flow, Thumb thumb)
        {
            Link link = this.currentLink;
            this.handleIndex = this.listThumbs.IndexOf(thumb);
            int last = link.Points.Count - 1;
            bool allowed;
            if (this.handleIndex == 0)
            {
                this.stretchHandle = StretchHandle.Start;
                allowed = flow.CanChangeOrg || link.IsAdjustOrg;
            }
            else if (this.handleIndex == last)
            {
                this.stretchHandle = StretchHandle.End;
                allowed = flow.CanChangeDst || link.IsAdjustDst;
            }
            else
            {
                this.stretchHandle = StretchHandle.Bend;
                allowed = flow.CanStretchLink && link.IsStretchable;
            }
            this.isStretching = this.handleIndex >= 0 && allowed && !flow.ConfirmLinkStretch(link);
            if (!this.isStretching)
            {
                this.stretchHandle = StretchHandle.None;
                return;
            }
            flow.TaskManager.StartAction(Norritia.WPF.Flow.Action.LinkStretch);
            if (flow.TaskManager.IsRecording)
                flow.TaskManager.SubmitTask(new LinkStretchTask(link));
        }

        /// <summary>
        /// Moves the dragged point to p, keeping the segments of the line style aligned.
        /// </summary>
        private void StretchTo(AddFlow flow, Point p)
        {
            // Kept for the auto-scroll ticks, which move the point on from the last one.
            this.beginStretchPoint = p;
            if (!this.isStretching)
                return;
            p = new Point(Math.Max(0, p.X), Math.Max(0, p.Y));
            Link link = this.currentLink;
            int index = this.handleIndex;
            if (link.LineStyle == LineStyle.Database)
            {
                link.MoveControlPoint(p, index);
            }
            else if (link.LineStyle == LineStyle.Orthogonal && link.Points.Count > 3)
            {
                link.PropagatePointMove(p, index);
            }
            else if (this.stretchHandle == StretchHandle.Start)
            {
                link.MoveOrgPoint(p);
            }
            else if (this.stretchHandle == StretchHandle.End)
            {
                link.MoveDstPoint(p);
            }
            else if (link.IsHVStyle)
            {
                link.MovePointAt(p, index);
            }
            else
            {
                link.Points[index] = p;
            }
            link.Refresh();
            Reposition(flow);
        }

        /// <summary>
        /// Ends a stretch. An end dropped on another node moves the link there, if the control
        /// allows it, no OrgChanging/DstChanging handler cancels it and the node accepts the link;
        /// an end dropped on a pin of its node takes that pin. A bend of a polyline or spline left
        /// nearly in line with its neighbours (within RemovePointDistance) is removed. The route is
        /// then worked out again, which brings an end that has to stay on its node back to it.
        /// </summary>
        private void EndStretch(AddFlow flow, Thumb thumb)
        {
            flow.AutoScrollManager.Stop();
            if (!this.isStretching)
            {
                this.stretchHandle = StretchHandle.None;
                return;
            }
            this.isStretching = false;

            Link link = this.currentLink;
            PointCollection points = link.Points;
            int last = points.Count - 1;
            if (this.stretchHandle == StretchHandle.End)
            {
                Point p = points[last];
                Node node = NodeAt(flow, p);
                if (node != null && node != link.Dst)
                {
                    if (flow.CanChangeDst && !flow.ConfirmDstChange(link, link.Dst) && flow.ValidateIncomingLink(link, node))
                    {
                        Node oldDst = link.Dst;
                        Pin pin = node.HitTestInPin(p);
                        link.Dst = node;
                        if (pin != null)
                            link.PinDstIndex = pin.Index;
                        flow.RaiseDstChanged(link, oldDst);
                    }
                }
                else if (node != null)
                {
                    Pin pin = node.HitTestInPin(p);
                    if (pin != null)
                        link.PinDstIndex = pin.Index;
                }
                if (AddFlow.HasValidDstPin(link))
                    link.MoveDstPoint(AddFlow.GetLinkDstPinPoint(link));
            }
            else if (this.stretchHandle == StretchHandle.Start)
            {
                Point p = points[0];
                Node node = NodeAt(flow, p);
                if (node != null && node != link.Org)
                {
                    if (flow.CanChangeOrg && !flow.ConfirmOrgChange(link, link.Org) && flow.ValidateOutgoingLink(link, node))
                    {
                        Node oldOrg = link.Org;
                        Pin pin = node.HitTestOutPin(p);
                        link.Org = node;
                        if (pin != null)
                            link.PinOrgIndex = pin.Index;
                        flow.RaiseOrgChanged(link, oldOrg);
                    }
                }
                else if (node != null)
                {
                    Pin pin = node.HitTestOutPin(p);
                    if (pin != null)
                        link.PinOrgIndex = pin.Index;
                }
                if (AddFlow.HasValidOrgPin(link))
                    link.MoveOrgPoint(AddFlow.GetLinkOrgPinPoint(link));
            }
            else if (link.IsPolylineOrSpline && this.handleIndex > 0 && this.handleIndex < last)
            {
                Point a = points[this.handleIndex - 1];
                Point b = points[this.handleIndex + 1];
                if (DistanceToLine(points[this.handleIndex], a, b) < flow.RemovePointDistance)
                    points.RemoveAt(this.handleIndex);
            }
            this.stretchHandle = StretchHandle.None;

            link.RefreshRoute();
            link.UpdateBounds();
            flow.TaskManager.EndAction();
            flow.jumpsDirty = true;
            flow.RefreshGraphBounds();
            Reposition(flow);
        }

        /// <summary>
        /// Returns the topmost node at the point, links and captions being passed over
        /// </summary>
        private static Node NodeAt(AddFlow flow, Point p)
        {
            for (int i = flow.Items.Count - 1; i >= 0; i--)
            {
                Node node = flow.Items[i] as Node;
                if (node != null && node.IsHitTestVisible && HitTestContext.Contains(node, p))
                    return node;
            }
            return null;
        }

        /// <summary>
        /// Distance from p to the line through a and b (to a itself when a and b are the same)
        /// </summary>
        private static double DistanceToLine(Point p, Point a, Point b)
        {
            Vector ab = b - a;
            if (ab.Length == 0)
                return (p - a).Length;
            return Math.Abs(Vector.CrossProduct(ab, p - a)) / ab.Length;
        }
    }
}
