/*
 * Undo and redo records for edits in a flow diagram control, one class per kind of edit, plus the
 * static setup of a shared tooltip and its show timer. Each task records an Action code, the
 * edited Item and, for most kinds, the owning AddFlow and its scroll offsets. Almost every class
 * keeps the "other" value of what it changes (bounds, angle, points, style, text, owner, z index,
 * end node, pin index) and swaps it with the live value, so Redo simply calls Undo and each call
 * reverses the one before. The add and remove tasks call the control's internal add and remove
 * methods in opposite directions instead. Tasks that hold an AddFlow do nothing when it was null
 * at construction.
 */
using System;
using System.Collections.Generic;
using System.Windows; 
using System.Windows.Controls; 
using System.Windows.Threading;
using System.Windows.Media;

namespace AddFlow.Internals
{
using Norritia.WPF.Flow;

    /// <summary>
    /// Redo takes the node out through RemoveNodeInternal and Undo puts it back through
    /// AddNodeInternal, so the two must be called alternately starting with whichever matches the
    /// node's current state.
    /// </summary>
    internal class NodeRemoveTask : Task
    {
		/// <summary>
		/// ZIndex read when the task is built; Undo writes it back after re-adding the node so the
		/// node regains that stacking position.
		/// </summary>
		private int zOrder; // zOrder
		/// <summary>
		/// Scroll offsets captured at construction; after every Redo or Undo these fields hold the
		/// offsets that were current just before that call, ready for the opposite call. They stay
		/// zero when the node had no AddFlow.
		/// </summary>
		private double horizontalOffset;
		private double verticalOffset;

		private NodeRemoveTask()
		{
		}

		/// <summary>
		/// AddFlow is taken from the node here; if it is null, both Redo and Undo return at once
		/// for the life of the task.
		/// </summary>
		internal NodeRemoveTask(Node node)
		{
			Code = Action.NodeRemove;
			Item = node;
            AddFlow = node.AddFlow;

			zOrder = node.ZIndex;

			if (AddFlow != null)
			{
				horizontalOffset = AddFlow.HorizontalOffset;
				verticalOffset = AddFlow.VerticalOffset;
			}
		}

		public override void Redo()
		{
            if (AddFlow == null)
                return;

		    Node node = Item as Node; 

			// Current offsets are read before anything changes so they can be stored for the next,
			// opposite call.
			double hOffset = AddFlow.HorizontalOffset;
			double vOffset = AddFlow.VerticalOffset;

			AddFlow.RemoveNodeInternal(node);

			// The saved offsets are applied after the removal, so the restored scroll position is
			// the last one set.
			AddFlow.SetHorizontalOffset(horizontalOffset);
			AddFlow.SetVerticalOffset(verticalOffset);

			// Trace: built at offsets (0, 0); the user scrolls to (120, 40) and Redo runs, so the
			// view returns to (0, 0) and the fields become (120, 40); a later Undo puts the view
			// back at (120, 40) and stores (0, 0).
			horizontalOffset = hOffset;
			verticalOffset = vOffset;
		}


		public override void Undo()
		{
            if (AddFlow == null)
                return;

            Node node = Item as Node; 

            double hOffset = AddFlow.HorizontalOffset;
            double vOffset = AddFlow.VerticalOffset;

            AddFlow.AddNodeInternal(node);
			// ZIndex is set only after AddNodeInternal has put the node back in the control.
			node.ZIndex = zOrder;

			AddFlow.SetHorizontalOffset(horizontalOffset);
			AddFlow.SetVerticalOffset(verticalOffset);

			horizontalOffset = hOffset;
			verticalOffset = vOffset;
		}
	}


    /// <summary>
    /// Redo adds the caption through AddCaptionInternal; Undo clears its selection and removes it
    /// through RemoveCaptionInternal; both swap the saved scroll offsets the same way as
    /// NodeRemoveTask.
    /// </summary>
    internal class CaptionAddTask : Task
    {
		private double horizontalOffset;
		private double verticalOffset;

		internal CaptionAddTask(Caption caption)
		{
			Code = Action.CaptionAdd;
			Item = caption;
			AddFlow = caption.AddFlow;

			if (AddFlow != null)
			{
				horizontalOffset = AddFlow.HorizontalOffset;
				verticalOffset = AddFlow.VerticalOffset;
			}
		}

		public override void Redo()
		{
            if (AddFlow == null)
                return;

            Caption caption = Item as Caption;

            double hOffset = AddFlow.HorizontalOffset;
            double vOffset = AddFlow.VerticalOffset;

            AddFlow.AddCaptionInternal(caption);

            AddFlow.SetHorizontalOffset(horizontalOffset);
            AddFlow.SetVerticalOffset(verticalOffset);

            horizontalOffset = hOffset;
            verticalOffset = vOffset;
		}


        public override void Undo()
        {
            if (AddFlow == null)
                return;

            Caption caption = Item as Caption;

            // A selected caption is deselected before it leaves the control; the flag is written
            // only when it is set.
            if (caption.IsSelected)
                caption.IsSelected = false;

            double hOffset = AddFlow.HorizontalOffset;
            double vOffset = AddFlow.VerticalOffset;

			AddFlow.RemoveCaptionInternal(caption);
            
            AddFlow.SetHorizontalOffset(horizontalOffset);
            AddFlow.SetVerticalOffset(verticalOffset);
            
            horizontalOffset = hOffset;
            verticalOffset = vOffset;

		}
	}


    /// <summary>
    /// Mirror of CaptionAddTask: Redo removes the caption and Undo re-adds it, then restores the
    /// ZIndex it had when the task was built.
    /// </summary>
    internal class CaptionRemoveTask : Task
    {
		private int zOrder; // zOrder
		private double horizontalOffset;
		private double verticalOffset;

		internal CaptionRemoveTask(Caption caption)
		{
			Code = Action.CaptionRemove;
			Item = caption;
			AddFlow = caption.AddFlow;
			zOrder = caption.ZIndex;

            if (AddFlow != null)
            {
                horizontalOffset = AddFlow.HorizontalOffset;
                verticalOffset = AddFlow.VerticalOffset;
            }
		}

		public override void Redo()
		{
            if (AddFlow == null)
                return;

            Caption caption = Item as Caption;

            double hOffset = AddFlow.HorizontalOffset;
            double vOffset = AddFlow.VerticalOffset;

            AddFlow.RemoveCaptionInternal(caption);

            AddFlow.SetHorizontalOffset(horizontalOffset);
            AddFlow.SetVerticalOffset(verticalOffset);

            horizontalOffset = hOffset;
            verticalOffset = vOffset;
		}


        public override void Undo()
        {
            if (AddFlow == null)
                return;

            Caption caption = Item as Caption;

            double hOffset = AddFlow.HorizontalOffset;
            double vOffset = AddFlow.VerticalOffset;

			AddFlow.AddCaptionInternal(caption);

			caption.ZIndex = zOrder; // restore zOrder

            AddFlow.SetHorizontalOffset(horizontalOffset); // restore horizontal scrollbar offset
            AddFlow.SetVerticalOffset(verticalOffset);   // restore vertical scrollbar offset

            horizontalOffset = hOffset;
            verticalOffset = vOffset;

		}
	}


    /// <summary>
    /// Redo re-adds the link and asks for a new layout pass; Undo deselects and removes it. Unlike
    /// the node and caption tasks, this class never applies its stored offsets; Redo only refreshes
    /// them from the control after the add.
    /// </summary>
    internal class LinkAddTask : Task
    {
		private double horizontalOffset;
		private double verticalOffset;

		private LinkAddTask()
		{
		}

		internal LinkAddTask(Link link)
		{
			Code = Action.LinkAdd;
			Item = link;
			AddFlow = link.AddFlow;

            if (AddFlow != null)
            {
                horizontalOffset = AddFlow.HorizontalOffset;
                verticalOffset = AddFlow.VerticalOffset;
            }
		}

		public override void Redo()
		{
            if (AddFlow == null)
                return;

            Link link = Item as Link;
            
            AddFlow.AddLinkInternal(link);

            double hOffset = AddFlow.HorizontalOffset;
            double vOffset = AddFlow.VerticalOffset;

            // InvalidateMeasure makes WPF run the control's measure pass again after the link is
            // added.
            AddFlow.InvalidateMeasure();
            horizontalOffset = hOffset;
            verticalOffset = vOffset;
		}


        public override void Undo()
        {
            if (AddFlow == null)
                return;

            Link link = Item as Link;

            if (link.IsSelected)
                link.IsSelected = false;

			AddFlow.RemoveLinkInternal(link);
		}
	}


    /// <summary>
    /// Swaps a node's bounds with the saved ones, then brings attached links, captions, adorners
    /// and link routes in line with the new bounds.
    /// </summary>
    internal class NodeLayoutTask : Task
    {
		/// <summary>
		/// Bounds to apply on the next call: first the oldBounds given to the constructor,
		/// afterwards the bounds that call replaced.
		/// </summary>
		internal Rect savedBounds;
		private double horizontalOffset;
		private double verticalOffset;
		private List<Point> linkEndPoints = new List<Point>();

		private NodeLayoutTask()
		{
		}

		// save to the node all the info needed to reconstitute its links
		internal NodeLayoutTask(Node node, Rect oldBounds)
		{
			Code = Action.ItemLayout;
			Item = node;
			AddFlow = node.AddFlow;

			savedBounds = oldBounds;

			// Each endpoint of an attached link is recorded only while it is not derived from the
			// node (NoDefaultDstConnectionPoint for the destination end,
			// NoDefaultOrgConnectionPoint for the origin end). A link whose origin and
			// destination are both this node can add two points.
			foreach (Link link in node.Links)
			{
				if (link.Dst == node)
				{
					if (!link.NoDefaultDstConnectionPoint)
						linkEndPoints.Add(link.Points[link.Points.Count - 1]);
				}

				if (link.Org == node)
				{
					if (!link.NoDefaultOrgConnectionPoint)
                        linkEndPoints.Add(link.Points[0]);
				}
			}

			if (AddFlow != null)
			{
				horizontalOffset = AddFlow.HorizontalOffset;
				verticalOffset = AddFlow.VerticalOffset;
			}
		}


		// redo
		public override void Redo()
		{
			// Undo is a pure swap, so calling it again reverses it. Example: saved A while the
			// node is at B; Undo moves the node to A and saves B; Redo moves it back to B and
			// saves A.
			Undo();
		}


		// undo
		public override void Undo()
		{
            if (AddFlow == null)
                return;

            Node node = Item as Node;  
            
            double hOffset = AddFlow.HorizontalOffset;
            double vOffset = AddFlow.VerticalOffset;

			// Get the node Org's and Dst's links before the layout task has been undone
			List<Point> listCurrent = new List<Point>();

			// Collected with the same rule as linkEndPoints in the constructor: an end is taken
			// only while its NoDefault flag is false.
			foreach (Link link in node.Links)
			{
				if (link.Dst == node)
				{
					if (!link.NoDefaultDstConnectionPoint)
						listCurrent.Add(link.Points[link.Points.Count - 1]);
				}

				if (link.Org == node)
				{
					if (!link.NoDefaultOrgConnectionPoint)
						listCurrent.Add(link.Points[0]);
				}
			}

            // Exchange bounds
			Rect swap = node.Bounds;
			node.Bounds = savedBounds;
			// Links and captions are updated right after the new bounds are set and before
			// Refresh, so the refresh draws the node with its dependents already moved.
			node.UpdateLinks();
			node.ArrangeCaptions();
			savedBounds = swap;

			node.Refresh();

            // Only a selected node that has an adorner needs repositioning.
            if (node.IsSelected && node.adorner != null)
                // Update adorners for port(s) anchored stuff 
                node.adorner.Reposition(AddFlow);

            // Recompute the links
			foreach (Link link in node.Links)
			{
				// Every attached link route is recomputed, whatever its connection-point flags.
				link.RefreshRoute();

				if (link.IsSelected && link.LinkAdorner != null)
                // Update adorners for middle points 
					link.LinkAdorner.Reposition(node.AddFlow);
			}

			// Offsets are restored last, after all geometry has changed.
			AddFlow.SetHorizontalOffset(horizontalOffset);
			AddFlow.SetVerticalOffset(verticalOffset);

			horizontalOffset = hOffset;
			verticalOffset = vOffset;
		}
	}

    /// <summary>
    /// Same bounds swap as NodeLayoutTask, applied to a caption; there is no per-link step, only
    /// the caption's own captions are rearranged.
    /// </summary>
    internal class CaptionLayoutTask : Task
    {
		/// <summary>
		/// Bounds for the next call: first oldBounds, then whatever each call replaced.
		/// </summary>
		internal Rect savedBounds;
		private double horizontalOffset;
		private double verticalOffset;
        private List<Point> linkEndPoints = new List<Point>();

		private CaptionLayoutTask()
		{
		}

		internal CaptionLayoutTask(Caption caption, Rect oldBounds)
		{
			Code = Action.ItemLayout;
			Item = caption;
			AddFlow = caption.AddFlow;

			savedBounds = oldBounds;

			if (AddFlow != null)
			{
				horizontalOffset = AddFlow.HorizontalOffset;
				verticalOffset = AddFlow.VerticalOffset;
			}
		}


		// redo
		public override void Redo()
		{
			Undo();
		}


		// undo
		public override void Undo()
		{
            if (AddFlow == null)
                return;

            Caption caption = Item as Caption;

            double hOffset = AddFlow.HorizontalOffset;
            double vOffset = AddFlow.VerticalOffset;

            // Exchange bounds
            Rect swap = caption.Bounds;
            caption.Bounds = savedBounds;
            // Captions that belong to this caption are rearranged before savedBounds is
            // overwritten and before Refresh.
            caption.ArrangeCaptions();
            savedBounds = swap;

            caption.Refresh();

            // Update adorners
            if (caption.IsSelected && caption.adorner != null)
                caption.adorner.Reposition(AddFlow);

            AddFlow.SetHorizontalOffset(horizontalOffset);
            AddFlow.SetVerticalOffset(verticalOffset);

            horizontalOffset = hOffset;
            verticalOffset = vOffset;
		}
	}


    /// <summary>
    /// Swaps the node's RotationAngle with savedAngle; the first call applies the angle given to
    /// the constructor.
    /// </summary>
    internal class NodeRotateTask : Task
    {
		/// <summary>
		/// Angle for the next call. Example: built with 0 while the node is at 90; Undo sets 0 and
		/// keeps 90; Redo sets 90 and keeps 0.
		/// </summary>
		private double savedAngle;
		private double horizontalOffset;
		private double verticalOffset;

        private NodeRotateTask()
		{
		}

		internal NodeRotateTask(Node node, double angle)
		{
			Code = Action.NodeRotate;
			Item = node;
            AddFlow = node.AddFlow;

            savedAngle = angle;

			if (AddFlow != null)
			{
				horizontalOffset = AddFlow.HorizontalOffset;
				verticalOffset = AddFlow.VerticalOffset;
			}
		}


		// redo
		public override void Redo()
		{
			Undo();
		}


		// undo
		public override void Undo()
		{
            if (AddFlow == null)
                return;

            Node node = Item as Node;

            double hOffset = AddFlow.HorizontalOffset;
            double vOffset = AddFlow.VerticalOffset;

            double angle = node.RotationAngle;
			node.RotationAngle = savedAngle;
			savedAngle = angle;

			AddFlow.SetHorizontalOffset(horizontalOffset);
			AddFlow.SetVerticalOffset(verticalOffset);

			horizontalOffset = hOffset;
			verticalOffset = vOffset;
		}
	}


    /// <summary>
    /// Same angle swap as NodeRotateTask, applied to a caption's RotationAngle, with the same
    /// scroll offset swap.
    /// </summary>
    internal class CaptionRotateTask : Task
    {
		private double savedAngle;
		private double horizontalOffset;
		private double verticalOffset;

        private CaptionRotateTask()
		{
		}

		internal CaptionRotateTask(Caption caption, double angle)
		{
			Code = Action.NodeRotate;
			Item = caption;
            AddFlow = caption.AddFlow;

            savedAngle = angle;

			if (AddFlow != null)
			{
				horizontalOffset = AddFlow.HorizontalOffset;
				verticalOffset = AddFlow.VerticalOffset;
			}
		}


		// redo
		public override void Redo()
		{
			Undo();
		}


		// undo
		public override void Undo()
		{
            if (AddFlow == null)
                return;

            Caption caption = Item as Caption;

            double hOffset = AddFlow.HorizontalOffset;
            double vOffset = AddFlow.VerticalOffset;

            double angle = caption.RotationAngle;
            caption.RotationAngle = savedAngle;
            savedAngle = angle;

            AddFlow.SetHorizontalOffset(horizontalOffset);
            AddFlow.SetVerticalOffset(verticalOffset);

            horizontalOffset = hOffset;
            verticalOffset = vOffset;
		}
	}


	/// <summary>
	/// Swaps a link's whole point list with a saved copy and marks the control's jumps for update.
	/// </summary>
	internal class LinkStretchTask : Task
	{
		private double horizontalOffset;
		private double verticalOffset;
        /// <summary>
        /// Copied point by point into a new collection, so later edits to link.Points do not reach
        /// this list.
        /// </summary>
        internal PointCollection savedPoints = new PointCollection();

		private LinkStretchTask()
		{
		}

		internal LinkStretchTask(Link link)
		{
			Code = Action.LinkStretch;
			Item = link;
			AddFlow = link.AddFlow;

			foreach (Point point in link.Points)
				savedPoints.Add(point);

			if (AddFlow != null)
			{
				horizontalOffset = AddFlow.HorizontalOffset;
				verticalOffset = AddFlow.VerticalOffset;
			}
		}


		// redo
		public override void Redo()
		{
			Undo();
		}


		// undo
		public override void Undo()
		{
            if (AddFlow == null)
                return;

            double hOffset = AddFlow.HorizontalOffset;
            double vOffset = AddFlow.VerticalOffset;

			Link link = Item as Link;

			// The live points are copied before link.Points is cleared, since the same collection
			// object is then refilled in place.
			PointCollection saveCurrentPoints = new PointCollection();

            // Save current center points
			foreach (Point point in link.Points)
				saveCurrentPoints.Add(point);

            // Restore center points
			link.Points.Clear();

			foreach (Point point in savedPoints)
				link.Points.Add(point);

            // Save center stretched points
			savedPoints = saveCurrentPoints;

			// jumpsDirty is set on every point swap, as it is in LinkReverseTask and
			// LinkStyleTask.
			AddFlow.jumpsDirty = true;

			link.Refresh();

            // For a selected link the adorner is detached and attached again so it is rebuilt from
            // the restored points.
            if (link.IsSelected)
            {
                link.DetachAdorner(link.AddFlow);
                link.AttachAdorner(link.AddFlow);
            }

            AddFlow.SetHorizontalOffset(horizontalOffset);
            AddFlow.SetVerticalOffset(verticalOffset);

            horizontalOffset = hOffset;
            verticalOffset = vOffset;
		}
	}


	/// <summary>
	/// Swaps the link's origin node with newOrg, and its PinOrgIndex with the saved one when they
	/// differ. No AddFlow or scroll offsets are involved.
	/// </summary>
	internal class LinkOrgChangeTask : Task
	{
		private Node newOrg;
		/// <summary>
		/// PinOrgIndex read at construction. Example: saved 2 and the link now has 0, so Undo sets
		/// 2 and saves 0; if both are 2 nothing is written.
		/// </summary>
		private int pinIndex;

		internal LinkOrgChangeTask(Link link, Node newOrg)
		{
			Code = Action.Org;
			Item = link;
			this.newOrg = newOrg;
			pinIndex = link.PinOrgIndex;
		}
        
		// redo
		public override void Redo()
		{
			Undo();
		}


		// undo
		public override void Undo()
		{
			Link link = Item as Link;

			Node oldOrg = link.Org;
			// The first call assigns the node given to the constructor and keeps the one it
			// replaced for the next call.
			link.Org = newOrg;
			newOrg = oldOrg;

            if (link.PinOrgIndex != pinIndex)
            {
                int id = link.PinOrgIndex;
                link.PinOrgIndex = pinIndex;
                pinIndex = id;
            }
		}
	}


	/// <summary>
	/// Destination counterpart of LinkOrgChangeTask: swaps Dst with newDst and PinDstIndex with the
	/// saved index when they differ.
	/// </summary>
	internal class LinkDstChangeTask : Task
	{
		private Node newDst;
		private int pinIndex;

		internal LinkDstChangeTask(Link link, Node newDst)
		{
			Code = Action.Dst;
			Item = link;
			this.newDst = newDst;
			pinIndex = link.PinDstIndex;
		}

		// redo
		public override void Redo()
		{
			Undo();
		}


		// undo
		public override void Undo()
		{
			Link link = Item as Link;

			Node oldDst = link.Dst;
			link.Dst = newDst;
			newDst = oldDst;

            if (link.PinDstIndex != pinIndex)
            {
                int id = link.PinDstIndex;
                link.PinDstIndex = pinIndex;
                pinIndex = id;
            }
		}
	}


    /// <summary>
    /// The first call writes the index given to the constructor into PinOrgIndex and keeps the
    /// previous one; each later call swaps them back.
    /// </summary>
    internal class LinkPinOrgIndexTask : Task
    {
        private int pinIndex;

        internal LinkPinOrgIndexTask(Link link, int newpinOrgIndex)
        {
            Item = link;
            Code = Action.PinOrgIndex;
            pinIndex = newpinOrgIndex;
        }

        // redo
        public override void Redo()
        {
            Undo();
        }


        // undo
        public override void Undo()
        {
            Link link = Item as Link;

            int saveIndex = link.PinOrgIndex;
            link.PinOrgIndex = pinIndex;
            pinIndex = saveIndex;
        }
    }


    /// <summary>
    /// Same swap as LinkPinOrgIndexTask, on PinDstIndex.
    /// </summary>
    internal class LinkPinDstIndexTask : Task
    {
        private int pinIndex;

        internal LinkPinDstIndexTask(Link link, int newpinDstIndex)
        {
            Item = link;
            Code = Action.PinDstIndex;
            pinIndex = newpinDstIndex;
        }

        // redo
        public override void Redo()
        {
            Undo();
        }


        // undo
        public override void Undo()
        {
            Link link = Item as Link;

            int saveIndex = link.PinDstIndex;
            link.PinDstIndex = pinIndex;
            pinIndex = saveIndex;
        }
    }


	/// <summary>
	/// Swaps the link's points and its Org and Dst with the values saved at construction.
	/// </summary>
	internal class LinkReverseTask : Task
	{
		/// <summary>
		/// Set to the same AddFlow as the base property; Undo checks and uses only this field.
		/// </summary>
		private AddFlow flow;
        private Node savedOrg;
        private Node savedDst;
        private PointCollection points = new PointCollection();

		private LinkReverseTask()
		{
		}

		internal LinkReverseTask(Link link)
		{
			Code = Action.Reverse;
			Item = link;
			AddFlow = link.AddFlow;
			flow = link.AddFlow;
			savedOrg = link.Org;
			savedDst = link.Dst;

			foreach (Point point in link.Points)
				points.Add(point);
		}


		// redo
		public override void Redo()
		{
			Undo();
		}


		// undo
		public override void Undo()
		{
            if (flow == null)
                return;

			Link link = Item as Link;

			// Copy of the live points, built from link.Points before that collection is cleared.
			PointCollection saveCurrentPoints = new PointCollection(link.Points);

			Node orgNode = link.Org;
			Node dstNode = link.Dst;

			link.Points.Clear();

			foreach (Point point in points)
				link.Points.Add(point);

			// The saved collection is cleared and refilled in place, so it keeps its identity
			// across calls.
			points.Clear();

			foreach (Point point in saveCurrentPoints)
				points.Add(point);

			// Org and Dst are written only when they differ from the saved nodes; when equal, the
			// saved node already matches.
			if (link.Org != savedOrg)
			{
				link.Org = savedOrg;
				savedOrg = orgNode;
			}

			if (link.Dst != savedDst)
			{
				link.Dst = savedDst;
				savedDst = dstNode;
			}

			flow.jumpsDirty = true;

            if (link.IsSelected)
            {
                link.DetachAdorner(flow);
                link.AttachAdorner(flow);
            }
		}
	}


	/// <summary>
	/// Swaps a link's LineStyle and its points with the saved style and points, then marks jumps
	/// for update and rebuilds a selected link's adorner.
	/// </summary>
	internal class LinkStyleTask : Task
	{
		private double horizontalOffset;
		private double verticalOffset;
        /// <summary>
        /// Style to apply on the next call; first the style given to the constructor.
        /// </summary>
        private LineStyle lineStyle;
        private PointCollection savedPoints = new PointCollection();

		private LinkStyleTask()
		{
		}

        internal LinkStyleTask(Link link, LineStyle style)
		{
			Code = Action.LineStyle;
			Item = link;
			AddFlow = link.AddFlow;

            lineStyle = style;

            // With no point collection nothing is saved, and Undo then skips restoring points as
            // well.
            if (link.Points != null)
                // save the link points 
                foreach (Point point in link.Points)
                    savedPoints.Add(point);

			if (AddFlow != null)
			{
				horizontalOffset = AddFlow.HorizontalOffset;
				verticalOffset = AddFlow.VerticalOffset;
			}
		}


		// redo
		public override void Redo()
		{
			Undo();
		}


		// undo
		public override void Undo()
		{
			if (AddFlow == null)
				return;

            Link link = Item as Link;

            double hOffset = AddFlow.HorizontalOffset;
            double vOffset = AddFlow.VerticalOffset;

            LineStyle reverseStyle = link.LineStyle;

            PointCollection saveCurrentPoints = new PointCollection();

            if (link.Points != null)
                foreach (Point point in link.Points)
                    saveCurrentPoints.Add(point);

            // Link line style restoration
            link.LineStyle = lineStyle;

            // Restore link points 
            if (link.Points != null)
            {
                link.Points.Clear();

                foreach (Point point in savedPoints)
                    link.Points.Add(point);
            }

            lineStyle = reverseStyle;

			savedPoints.Clear();

			foreach (Point point in saveCurrentPoints)
				savedPoints.Add(point);

            AddFlow.jumpsDirty = true;

            if (link.IsSelected)
            {
                link.DetachAdorner(AddFlow);
                link.AttachAdorner(AddFlow);
            }

			AddFlow.SetHorizontalOffset(horizontalOffset);
			AddFlow.SetVerticalOffset(verticalOffset);

			horizontalOffset = hOffset;
			verticalOffset = vOffset;
		}
	}


	/// <summary>
	/// Swaps the item's Text with savedText, which starts as the text read at construction.
	/// </summary>
	internal class ContentTextEditTask : Task
	{
		private string savedText;

		private ContentTextEditTask()
		{
		}

		internal ContentTextEditTask(ContentItem item)
		{
			Code = Action.InPlaceTextEdition;
            Item = item;
			savedText = item.Text;
		}


		// redo
		public override void Redo()
		{
			Undo();
		}


		// undo
		public override void Undo()
		{
			ContentItem item = Item as ContentItem;

			string newText = item.Text;
            item.Text = savedText;
			savedText = newText;
		}
	}


    /// <summary>
    /// Swaps the caption's Owner with newOwner; the first call assigns the owner given to the
    /// constructor.
    /// </summary>
    internal class CaptionOwnerTask : Task
    {
		private Item newOwner;

		internal CaptionOwnerTask(Caption item, Item owner)
		{
			Code = Action.Owner;
			Item = item;
            newOwner = owner;
		}


		// redo
		public override void Redo()
		{
			Undo();
		}


		// undo
		public override void Undo()
		{
            Caption caption = Item as Caption;

            Item oldOwner = caption.Owner;
            caption.Owner = newOwner;
            newOwner = oldOwner;
		}
	}


    /// <summary>
    /// Swaps the item's ZIndex with the saved one. Each call reverses the one before.
    /// </summary>
    internal class ItemZOrderTask : Task
    {
        /// <summary>
        /// Example: ZIndex 3 at construction and 7 later; Undo sets 3 and keeps 7; Redo sets 7 and
        /// keeps 3.
        /// </summary>
        private int zOrder;

        internal ItemZOrderTask(Item item)
        {
            Code = Action.ZOrder;
            Item = item;

            zOrder = Item.ZIndex;
        }

        public override void Redo()
        {
            Undo();
        }

        public override void Undo()
        {
            int id = Item.ZIndex;

            Item.ZIndex = zOrder;

            zOrder = id;
        }
    }

internal static partial class ToolTipHelper
{
	/// <summary>
	/// Delegate kept for supplying tooltip content; it stays unset in this static constructor.
	/// </summary>
	static ToolTipContentProviderDelegate contentProvider; // ToolTip content provider 
	static object tipItem; // item under the tip
	/// <summary>
	/// One ToolTip instance is shared by every use of the helper.
	/// </summary>
	static ToolTip toolTip;
	static Point lastMousePosition; // position for last mouse move
	/// <summary>
	/// Timer that fires after the tooltip's initial show delay; it calls OnShowTipDelayIsOver on
	/// the dispatcher thread.
	/// </summary>
	static DispatcherTimer showTimer; // timer for ToolTip

	static ToolTipHelper()
	{
		// The ToolTip is created first because the timer interval is read from it.
		toolTip = new ToolTip();
		showTimer = new DispatcherTimer();

		// GetInitialShowDelay returns milliseconds, converted to ticks through the long
		// TicksPerMillisecond, so the product cannot overflow int. Example: 400 ms gives 4,000,000
		// ticks. The timer is only configured here, not started.
		showTimer.Interval = new TimeSpan(ToolTipService.GetInitialShowDelay(toolTip) * TimeSpan.TicksPerMillisecond);
		showTimer.Tick += OnShowTipDelayIsOver;
	}
}
}
