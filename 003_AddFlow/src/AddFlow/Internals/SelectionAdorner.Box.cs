using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;

namespace AddFlow.Internals {
  partial class SelectionAdorner {
    /// <summary>
    /// Places the box between the press point and the mouse. The mouse position is read again,
    /// because after an auto-scroll tick the diagram has moved under a mouse that has not.
    /// </summary>
    private void AdjustRectangle ()
    {
      if (this.IsMouseCaptured)
        endPoint = Mouse.GetPosition(this);
      // Without a style the box would not show: it gets a dashed outline.
      if (rectangle.Style == null && rectangle.Stroke == null) {
        rectangle.Stroke = Brushes.Gray;
        rectangle.StrokeThickness = 1 / addflow.Zoom;
        rectangle.StrokeDashArray = new DoubleCollection(new double[] { 4, 4 });
      }
      Rect r = new Rect(startPoint, endPoint);
      Canvas.SetLeft(rectangle, r.Left);
      Canvas.SetTop(rectangle, r.Top);
      rectangle.Width = r.Width;
      rectangle.Height = r.Height;
    }

    /// <summary>
    /// Selects the items of the box: those inside it when it was drawn to the right, those it
    /// touches when it was drawn to the left.
    /// </summary>
    private void SelectItems (Norritia.WPF.Flow.AddFlow flow)
    {
      Rect r = new Rect(startPoint, endPoint);
      if (endPoint.X >= startPoint.X)
        flow.SelectItemsInsideRect(r);
      else
        flow.SelectItemsIntersectingRect(r);
    }
  }
}
