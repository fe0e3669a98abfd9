using System;
using System.Collections.Generic;
using System.Windows;
using Norritia.WPF;
using System.Windows.Media;
using AddFlow.Internals;
using System.ComponentModel;

namespace Norritia.WPF.Flow
{
  /// <summary>
  /// A node of the diagram
  /// </summary>
  public class Node : ContentItem
  {
    #region Fields

    // Members
    double angle;
    List<Link> links;
    PointCollection pinsLayout;
    List<Pin> pins;
    ConnectionMode inConnetionMode = ConnectionMode.Center;
    ConnectionMode outConnetionMode = ConnectionMode.Center;
    bool isLinkingOver = false;
    bool isInLinkable = true;
    bool isOutLinkable = true;

    #endregion

    #region Constructors

    /// <summary>
    /// Initializes the Node with default values
    /// </summary>
    public Node()
    {
      // Initializes Node with default values
      InitializeFromModel(null);
    }

    /// <summary>
    /// Constructor using a node as model
    /// </summary>
    /// <param name="left">X position</param>
    /// <param name="top">Y position</param>
    /// <param name="width">the width</param>
    /// <param name="height">the height</param>
    /// <param name="text">the text</param>
    /// <param name="node">the model node</param>
    public Node (double left, double top, double width, double height, string text, Node node)
    {
      // Negative values are rejected before the model is copied, so a failed construction copies
      // nothing.
      if (left < 0 || top < 0 || width < 0 || height < 0)
        throw new AddFlowException(Messages.OutOfArea);

      // Initializes Node like a copy of the model
      InitializeFromModel(node);
      // Bounds are set after the model copy, because the null-model branch resets them to an empty
      // rect.
      Bounds = new Rect(left, top, width, height);
      Text = text;
    }

    /// <summary>
    /// Constructor using the node model of an AddFlow
    /// </summary>
    /// <param name="left">X position</param>
    /// <param name="top">Y position</param>
    /// <param name="width">the width</param>
    /// <param name="height">the height</param>
    /// <param name="text">the text</param>
    /// <param name="addflow">the addflow whose node model is used</param>
    public Node (double left, double top, double width, double height, string text, AddFlow addflow)
    {
      if (left < 0 || top < 0 || width < 0 || height < 0)
        throw new AddFlowException(Messages.OutOfArea);

      // Initializes Node like a copy of the model
      InitializeFromModel(addflow != null ? addflow.NodeModel : null);
      Bounds = new Rect(left, top, width, height);
      Text = text;
    }

    #endregion

    #region Properties

    /// <summary>
    /// Returns the collection of links that come to the node or that leave it
    /// </summary>
    [Category("Data")]
    [Description ("Returns the collection of links that come to the node or that leave it")]
    [Browsable(false)]
    public List<Link> Links {
      get { return links; } 
      internal set { links = value; } }

    [Category("Behavior")]
    [Description ("Sets or gets the list of node pins")]
    [DefaultValue (null)]
    [Browsable(false)]
    public PointCollection PinsLayout {
      get { return pinsLayout; } 
      set { pinsLayout = value; }
    }

    /// <summary>
    /// Returns true if the PinLayout is different from the model i.e. AddFlow.NodeModel.PinsLayout
    /// </summary>
    /// <returns>same remark</returns>
    public bool ShouldSerializePinsLayout() {
      // With no AddFlow there is no model to compare against, so any layout counts as a change.
      if (AddFlow == null)
        return (PinsLayout != null);
      // When only one side has a layout, that counts as a difference; when neither has one, there
      // is none.
      if (PinsLayout != null)
        if (AddFlow.NodeModel.PinsLayout != null) {
          if (PinsLayout.Count != AddFlow.NodeModel.PinsLayout.Count)
            return true;
          for (int i=0; i<PinsLayout.Count; i++)
            if (PinsLayout[i] != AddFlow.NodeModel.PinsLayout[i])
              return true;
          return false;
        }
      return (PinsLayout != null) != (AddFlow.NodeModel.PinsLayout != null);
    }

    /// <summary>
    /// Returns the collection of pins
    /// </summary>
    public List<Pin> Pins {
      get { return pins; } 
      internal set { pins = value; } 
    }

    /// <summary>
    /// Gets and sets the position of the node
    /// </summary>
    [Category("Layout")]
    public override Point Location {
      get { return Bounds.Location; }
      set {
        // If value is new
        if (Bounds.Location != value) {
          // If value has negative component, throw an Exception
          if (value.X < 0 || value.Y < 0)
            throw new AddFlowException(Messages.OutOfArea);

          // Change node location
          Rect rectold = Bounds;
          // Rect is a struct, so it is edited as a copy and then assigned back to Bounds.
          Rect r = Bounds;
          r.Location = value;
          Bounds = r;

          // When AddFlow is not null do
          if (AddFlow != null) {
            // Task update
            bool hasnotbeenadded = false;
            TaskManager taskmanager = AddFlow.TaskManager;
            // While recording, a run of layout changes of the node keeps only the task of its
            // first change, which undoes the whole run: the latest task, when it is a layout task,
            // is set aside here, and PopTaskFromQueue below merges the new one into it.
            if (taskmanager.IsRecording) {
              hasnotbeenadded = taskmanager.IsLatestTaskNotEqualTo(Action.ItemLayout);
              if (!hasnotbeenadded)
                taskmanager.SetLatestCodeNone(Action.ItemLayout);
            }

            // Task update
            if (taskmanager.IsRecording)
              taskmanager.SubmitTask(new NodeLayoutTask(this, rectold));

            // Each link endpoint follows the node, so routes and bounds are rebuilt before
            // repainting.
            if (Links != null) {
              using (List<Link>.Enumerator enumerator = Links.GetEnumerator()) {
                while (enumerator.MoveNext()) {
                  Link link = enumerator.Current;
                  // Recalculation of the link points
                  link.RefreshRoute();
                  link.UpdateBounds();
                  // link repaint
                  link.Refresh();
                }
              }
            }

            // Repaint rectangle
            Refresh();

            // Selection update
            if (IsSelected && adorner != null)
              adorner.Reposition(AddFlow);

            // Test whether nodes are in the view
            double dx = Bounds.Left - rectold.Left;
            double dy = Bounds.Top - rectold.Top;
            if (((dx > 0) && (Bounds.Right > AddFlow.GraphRect.Right)) ||
                ((dy > 0) && (Bounds.Bottom > AddFlow.GraphRect.Bottom))) {
              // The links are expanded too, because their new routes can reach beyond the node
              // itself.
              AddFlow.ExpandGraphBounds(this, true, true);
              foreach (Link link in Links)
                AddFlow.ExpandGraphBounds(link, true, true);
            }
            else if ((dx <= 0 && (Bounds.Right - dx >= AddFlow.GraphRect.Right)) ||
                     (dy <= 0 && (Bounds.Bottom - dy >= AddFlow.GraphRect.Bottom)))
              AddFlow.RefreshGraphBounds();

            // End the merge of a run of changes (see above)
            taskmanager.PopTaskFromQueue();
          }
        }
      }
    }

    /// <summary>
    /// Gets and sets the dimensions of the node
    /// </summary>
    [Category("Layout")]
    public override Size Size {
      get { return Bounds.Size; }
      set {
        // If value is new
        if (Bounds.Size != value) {
          // If value has negative dimension throw an Exception
          if (value.Width < 0 || value.Height < 0)
            throw new AddFlowException(Messages.OutOfArea);

          // Change node size
          Rect rectold = Bounds;
          // Only the size changes; the location stays fixed, so the node grows to the right and
          // down.
          Rect r = Bounds;
          r.Size = value;
          Bounds = r;

          if (AddFlow != null) {
            // Task update
            if (AddFlow.TaskManager.IsRecording)
              AddFlow.TaskManager.SubmitTask(new NodeLayoutTask(this, rectold));

            // Recalculation of the links
            foreach (Link link in Links) {
              link.RefreshRoute();
              // Repaint links
              link.Refresh();

              if (link.IsSelected && link.LinkAdorner != null)
                link.LinkAdorner.Reposition(AddFlow);
            }

            // Repaint rectangle
            Refresh();

            // Selection update
            if (IsSelected && adorner != null)
              adorner.Reposition(AddFlow);

            // Test whether nodes are in the view
            double dx = Bounds.Left - rectold.Left;;
            double dy = Bounds.Top - rectold.Top;;
            if (((dx > 0) && (Bounds.Right > AddFlow.GraphRect.Right)) ||
                ((dy > 0) && (Bounds.Bottom > AddFlow.GraphRect.Bottom))) {
              AddFlow.ExpandGraphBounds(this, true, true);
              foreach (Link link in Links)
                AddFlow.ExpandGraphBounds(link, true, true);
            }
            else if ((dx <= 0 && (Bounds.Right - dx >= AddFlow.GraphRect.Right)) ||
                     (dy <= 0 && (Bounds.Bottom - dy >= AddFlow.GraphRect.Bottom)))
              AddFlow.RefreshGraphBounds();

            // Measure is invalidated because the scroll extent may depend on the node size.
            AddFlow.InvalidateMeasure();
          }
        }
      }
    }

    /// <summary>
    /// Gets and sets the rotation angle
    /// </summary>
    public override double RotationAngle {
      get { return angle; }
      set { 
        if (angle != value) {
          // The old angle is kept so undo can restore it and theta can be worked out.
          double oldangle = angle;

          // Store new value
          angle = value;
          
          // When AddFlow is not null do
          if (AddFlow != null) {
            // Task update
            AddFlow.TaskManager.SetLatestCodeNone(Action.NodeRotate);
            if (AddFlow.TaskManager.IsRecording)
              AddFlow.TaskManager.SubmitTask(new NodeRotateTask(this, oldangle));

            // Update coordinates of the connection points
            double theta = angle - oldangle;
            Point center = GeometryPointExtractor.GetCenter(Bounds);
            foreach (Link link in Links) {
              link.RefreshRoute();
              // A link's endpoints turn with the node only when they attach to pins or the border;
              // center-connected ends are left as routed.
              if (this == link.Org)
                if (link.Org.OutConnectionMode != ConnectionMode.Center) {
                  int i0 = 0;
                  Point p0 = link.Points[i0];
                  p0 = GeometryPointExtractor.RotatePoint(p0, center, theta);
                  link.Points[i0] = p0;
                }
              if (this == link.Dst)
                if (link.Dst.InConnectionMode != ConnectionMode.Center) {
                  // The destination end is always the last point of the route.
                  int i1 = link.Points.Count - 1;
                  Point p1 = link.Points[i1];
                  p1 = GeometryPointExtractor.RotatePoint(p1, center, theta);
                  link.Points[i1] = p1;
                }
              link.Refresh();
              if (link.IsSelected && link.LinkAdorner != null)
                link.LinkAdorner.Reposition(AddFlow);
            }

            // Rectangle repaint
            Refresh();

            // Selection update
            if (IsSelected && adorner != null)
              adorner.Reposition(AddFlow);

            // End the merge of a run of changes (see above)
            AddFlow.TaskManager.PopTaskFromQueue();
          }
        }
      }
    }

    /// <summary>
    /// Indicates the connection of a link coming from its connection point
    /// or by way of the center of the node
    /// </summary>
    [Category("Behavior")]
    [DefaultValue(ConnectionMode.Center)]
    [Description ("Indicates how a coming link is connected to the destination node")]
    public ConnectionMode InConnectionMode {
      get { return inConnetionMode; }
      set { inConnetionMode = value; }
    }

    /// <summary>
    /// Indicates the connection of a link leaving its connection point
    /// or by way of the center of the node
    /// </summary>
    [Category("Behavior")]
    [DefaultValue(ConnectionMode.Center)]
    [Description ("Indicates how a leaving link is connected to the origin node")]
    public ConnectionMode OutConnectionMode {
      get { return outConnetionMode; }
      set { outConnetionMode = value; }
    }

    /// <summary>
    /// Returns true when a link is connected to a node for example.
    /// Gives the power to show some hittest feedback
    /// </summary>
    public bool IsLinkingOver {
      get { return isLinkingOver; } 
      internal set { isLinkingOver = value; } 
    }

    /// <summary>
    /// Determines whether the node accepts or not incoming links during mouse connections
    /// </summary>
    [Category("Behavior")]
    [Description ("Determines whether the node accept incoming links")] 
    [DefaultValue(true)]
    public bool IsInLinkable {
      get { return isInLinkable; } 
      set { isInLinkable = value; } 
    }

    /// <summary>
    /// Determines whether the node accepts or not outgoing links during mouse connections
    /// </summary>
    [Category("Behavior")]
    [Description ("Determines whether the node accept outgoing links")]
    [DefaultValue(true)]
    public bool IsOutLinkable {
      get { return isOutLinkable; } 
      set { isOutLinkable = value; }
    }

    #endregion

    /// <summary>
    /// Utility function which returns the other node a link is connected to
    /// </summary>
    /// <param name="link">a link connected to this node</param>
    /// <returns>the other node linked to this node</returns>
    public Node GetLinkedNode (Link link)
    {
      // Returns null for a null link, or for a link that does not touch this node.
      Node other = null;
      if (link != null) {
        if (link.Org == this)
          other = link.Dst;
        else if (link.Dst == this)
          other = link.Org;
      }

      return other;
    }

    // Method which returns the pin of the node which can originates a link
    internal Pin HitTestOutPin (Point mousepoint) {
      Pin pin = null;
      if (Pins != null)
        foreach (Pin i in Pins)
          if ((i.Out) && (i.IsEnabled)) {
            Point p = i.GetPinPosition();
            double width = i.Width;
            double height = i.Height;
            // The pin's hit box is centered on its position. Disabled pins, and pins that cannot
            // start a link, are never hit.
            Rect rectpin = new Rect(p.X - (width/2), p.Y - (height/2), width, height);
            if (rectpin.Contains(mousepoint)) {
              pin = i;
              break;
            }
          }
      return pin;
    }

    // Method which returns the node pin if it is a destination of a link
    internal Pin HitTestInPin (Point mousepoint) {
      // Returns the first enabled incoming pin whose box holds the point, in list order.
      Pin pin = null;
      if (Pins != null)
        foreach (Pin i in Pins)
          if ((i.In)) {
            if ((i.IsEnabled)) {
              Point p = i.GetPinPosition();
              double width = i.Width;
              double height = i.Height;
              Rect rectpin = new Rect(p.X - (width/2), p.Y - (height/2), width, height);
              if (rectpin.Contains(mousepoint)) {
                pin = i;
                break;
              }
            }
          }
      return pin;
    }

    /// <summary>
    /// Recalculates all link points
    /// </summary>
    internal void UpdateLinks ()
    {
      // Nothing is rerouted while the node is outside any AddFlow.
      if (Links != null)
        if (AddFlow != null)
          foreach (Link link in Links) {
            link.RefreshRoute();
            link.UpdateBounds();
          }
    }

    /// <summary>
    /// True when node nd shares a flow arc originating from this node
    /// </summary>
    internal bool IsLinkedTo (Node nd)
    {
      bool isconnected = false;
      
      // Only links from this node to nd count; a link from nd back to this node does not.
      foreach (Link link in Links)
        if (link.Dst == nd)
          if (link.Org == this) {
            isconnected = true;
            break;
          }

      return isconnected;
    }

    /// <summary>
    /// True when node nd shares a flow arc ending at this node
    /// </summary>
    internal bool IsLinkedFrom (Node nd)
    {
      bool isconnected = false;

      foreach (Link link in Links)
        if (link.Org == nd)
          if (link.Dst == this) {
            isconnected = true;
            break;
          }

      return isconnected;
    }

    /// <summary>
    /// Node has changed its dimensions or its pin has moved
    /// So the link have to change their path
    /// </summary>
    internal void ScalePinPoints (AddFlow addflow, Size oldsize, Size newsize)
    {
      // A zero old dimension would divide by zero, so the pins are left where they are.
      if (oldsize.Width == 0 || oldsize.Height == 0)
        return;

      // The ratios scale each pin's offset from the top-left corner. Width 100 to 200 gives 2, so
      // a pin 30 px in moves to 60 px.
      double hr = newsize.Width / oldsize.Width;
      double vr = newsize.Height / oldsize.Height;

      // Only pin-mode ends are scaled; other ends are rerouted elsewhere.
      if (OutConnectionMode == ConnectionMode.Pin) {
        foreach (Link link in Links) {
          if (link.Org == this) {
            // Get link first point which is the pin position
            Point p0 = link.GetPoint(0);
            // Adjust link point
            p0.X = Location.X + ((p0.X - Location.X) * hr);
            p0.Y = Location.Y + ((p0.Y - Location.Y) * vr);
            link.SetPoint(p0, 0);
          }
        }
      }

      if (InConnectionMode == ConnectionMode.Pin) {
        foreach (Link link in Links) {
          if (link.Dst == this) {
            // Get link end point which is the pin position
            Point p1 = link.GetPoint(link.CountPoints()-1);
            // Adjust link point 
            p1.X = Location.X + ((p1.X - Location.X) * hr);
            p1.Y = Location.Y + ((p1.Y - Location.Y) * vr);
            link.SetPoint(p1, link.CountPoints()-1);
          }
        }
      }
    }

    private void InitializeFromModel (Node model) {
      if (model != null) {
        // Only the modifiable properties of this class are copied !!!
        // The other properties are null by default
        Geometry = model.Geometry != null ? model.Geometry.Clone() : null;
        Fill = model.Fill;
        Stroke = model.Stroke;
        StrokeThickness = model.StrokeThickness;
        DashStyle = model.DashStyle;

        Foreground = model.Foreground;
        FontFamily = model.FontFamily;
        FontSize = model.FontSize;
        FontStyle = model.FontStyle;
        FontStretch = model.FontStretch;
        FontWeight = model.FontWeight;
        FontUnderline = model.FontUnderline;
        FontStrikethrough = model.FontStrikethrough;
        TextTrimming = model.TextTrimming;
        TextPosition = model.TextPosition;
        TextMargin = model.TextMargin;

        ImagePosition = model.ImagePosition;
        ImageMargin = model.ImageMargin;

        Text = model.Text;

        Tooltip = model.Tooltip;
        Image = model.Image;
        IsEditable = model.IsEditable;
        IsXMoveable = model.IsXMoveable;
        IsYMoveable = model.IsYMoveable;
        IsXSizeable = model.IsXSizeable;
        IsYSizeable = model.IsYSizeable;
        IsRotatable = model.IsRotatable;
        IsInLinkable = model.IsInLinkable;
        IsOutLinkable = model.IsOutLinkable;
        IsClipContent = model.IsClipContent;
        IsImageSizeFitContentArea = model.IsImageSizeFitContentArea;
        IsHitTestVisible = model.IsHitTestVisible;
        IsSelectable = model.IsSelectable;
        
        OutConnectionMode = model.OutConnectionMode;
        InConnectionMode = model.InConnectionMode;

        // The pin layout is copied point by point, so editing it leaves the model unchanged.
        PinsLayout = null;
        if (model.PinsLayout != null) {
          PinsLayout = new PointCollection();
          foreach (Point point in model.PinsLayout)
            PinsLayout.Add(point);
        }

        // The links and captions are always fresh empty lists; connections are never inherited
        // from the model.
        Links = new List<Link>();

        Captions = new List<Caption>();
      
      }
      else {
        // The default node is zero-sized at the origin until a constructor sets its bounds.
        Bounds = new Rect(0, 0, 0, 0);

        // Recommended settings
        TextPosition = Norritia.WPF.Flow.TextPosition.CenterMiddle;
        ImagePosition = Norritia.WPF.Flow.ImagePosition.CenterMiddle;
        TextMargin = new Thickness(0, 0, 0, 0);
        ImageMargin = new Thickness(0, 0, 0, 0);

        Stroke = Brushes.Black;
        StrokeThickness = 1;

        IsHitTestVisible = true;
        IsSelectable = true;
        IsXMoveable = true;
        IsYMoveable = true;
        IsXSizeable = true;
        IsYSizeable = true;
        IsRotatable = true;
        IsEditable = true;
        IsOutLinkable = true;
        IsInLinkable = true;
        IsClipContent = true;
        IsImageSizeFitContentArea = false;

        OutConnectionMode = ConnectionMode.Center;
        InConnectionMode = ConnectionMode.Center;

        Text = null;
        Tooltip = null;
        Image = null;

        PinsLayout = null;
        Pins = null;

        Links = new List<Link>();

        Captions = new List<Caption>();
      }
    }

    // The geometric shape of the node
    internal override Geometry CreateContentGeometry (Geometry geomsource, Rect bounds) {
      // Clone of the source geometry
      Geometry geom = geomsource != null ? geomsource.Clone() : new EllipseGeometry (new Rect(0, 0, 1, 1));
      
      // Add transformation to position the node at any location and any size
      TransformGroup transfrm = new TransformGroup();
      // Add scale transformation to match the bounds size
      transfrm.Children.Add (new ScaleTransform(
          bounds.Width / geom.Bounds.Width,
          bounds.Height / geom.Bounds.Height));
      // Add the translation transformation to position the node
      transfrm.Children.Add (new TranslateTransform (bounds.Left, bounds.Top));
      // Add optional user defined node transformation
      transfrm.Children.Add (geom.Transform);
      // The order is scale, then translate, then the user transform, so the user transform works
      // in diagram coordinates.
      geom.Transform = transfrm;
      
      return geom;
    }
  }
}
