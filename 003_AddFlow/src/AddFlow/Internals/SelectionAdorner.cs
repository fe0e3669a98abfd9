using System.Windows;
using System;
using System.Windows.Controls;
using Norritia.WPF.Flow;
using System.Collections.Generic;
using System.Windows.Documents;
using System.Windows.Media;
using System.Windows.Input;
using System.Windows.Shapes;
using System.Windows.Ink;

namespace AddFlow.Internals {
  partial class SelectionAdorner : Adorner {
    /// <summary>
    /// Both corners start at the press point, so the box is empty until the first mouse move.
    /// </summary>
    private Point startPoint;
    private Point endPoint;
    private Norritia.WPF.Flow.AddFlow addflow;
    private Rectangle rectangle;
    private Canvas canvas;
    private VisualCollection visuals;

    internal SelectionAdorner (Norritia.WPF.Flow.AddFlow a, Point point)
      : base (a)
    {
      addflow = a;
      
      // intialisation of the rectangle
      startPoint = point;
      endPoint = point;
      canvas = new Canvas ();
      // Only to intercept mouse events
      canvas.Background = Brushes.Transparent;
      // The canvas is the only visual child; VisualChildrenCount and GetVisualChild report it
      // through this collection.
      visuals = new VisualCollection (this);
      visuals.Add (canvas);
      rectangle = new Rectangle();
      
      // A missing style resource makes FindResource throw; the exception is swallowed and the
      // rectangle keeps the default style.
      try {
        if (addflow.SelectionBoxStyle != null)
          rectangle.Style = addflow.SelectionBoxStyle;
        else
          rectangle.Style = addflow.FindResource ("SelectionBoxStyle") as Style;
      } catch {}
      canvas.Children.Add (rectangle);
      // Cleared again on mouse up or on lost capture, whichever comes first.
      addflow.IsSelecting = true;
    }

    protected override int VisualChildrenCount {
      get { return visuals.Count; }
    }

    protected override Visual GetVisualChild (int index) {
      return visuals[index];
    }

    protected override Size ArrangeOverride (Size finalSize) {
      canvas.Arrange (new Rect (finalSize));
      return finalSize;
    }

    /// <summary>
    /// Override of the processing of the OnMouseMove event
    /// </summary>
    protected override void OnMouseMove (MouseEventArgs e) {
      if (e.LeftButton == MouseButtonState.Pressed) {
        
        // Capture keeps the drag events arriving when the pointer leaves the view, which feeds
        // auto scrolling.
        if (!this.IsMouseCaptured)
          // The CaptureMouse is only used when the mouse pressed button is down
          this.CaptureMouse();

        endPoint = e.GetPosition(this);
        // When auto scrolling starts, the timer tick resizes the box and selects, so this call
        // skips both.
        if (!addflow.AutoScrollManager.TryAutoScroll (addflow, new EventHandler (TimerScrollOnTick))) {
          // Call the adjust rectangle method
          AdjustRectangle();
          // Drag function
          if (addflow.CanSelectOnMouseMove)
            SelectItems(addflow);
        }
        e.Handled = true;
      }
    }

    /// <summary>
    /// Override of the processing of the OnMouseUp event
    /// </summary>
    protected override void OnMouseUp (MouseButtonEventArgs e) {
      // The final selection is always applied on release, even when CanSelectOnMouseMove is false.
      SelectItems(addflow);
      addflow.IsSelecting = false;
      if (this.IsMouseCaptured)
        this.ReleaseMouseCapture();

      // remove the adorner of the layer because now the mouse is not captured
      AdornerLayer al = AdornerLayer.GetAdornerLayer(addflow);
      // The layer can be null if the control has left the visual tree.
      if (al != null)
        al.Remove(this);
    }

    /// <summary>
    /// Override of the processing that occurs when the mouse capture is lost
    /// </summary>
    protected override void OnLostMouseCapture (MouseEventArgs e) {
      // Releasing capture in OnMouseUp also raises this, so the adorner may be removed twice; the
      // layer tolerates it.
      base.OnLostMouseCapture(e);
      addflow.IsSelecting = false;

      // remove the adorner of the layer because now the mouse is not captured
      AdornerLayer al = AdornerLayer.GetAdornerLayer(addflow);
      if (al != null)
        al.Remove(this);
    }

    /// <summary>
    /// Method executed by the Timer
    /// </summary>
    private void TimerScrollOnTick (Object sender, EventArgs args)
    {
      // Calculs new Vertical/Horizontal jump
      Point point = addflow.AutoScrollManager.GetScrollDelta (addflow, false);
      // Update adorner dimension
      AdjustRectangle();
      // Selection of the items
      if (addflow.CanSelectOnMouseMove)
        SelectItems(addflow);
    }
  }
}
