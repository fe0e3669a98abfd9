using System.Windows;
using Norritia.WPF;
using Norritia.WPF.Flow;
using System.Windows.Controls;

namespace AddFlow.Internals {
  #region Node task classes

  /// <summary>
  /// Node add/remove class
  /// </summary>
  class NodeAddTask : Norritia.WPF.Flow.Task
  {
    #region Fields

    /// <summary>
    /// This holds the scroll offset to restore at the next Undo or Redo. The two methods swap it
    /// with the current offset.
    /// </summary>
    private double previousHOffset;
    private double previousVOffset;

    #endregion

    #region Constructors

    // Default constructor which is not used by client code
    NodeAddTask ()
    {
    }

    /// <summary>
    /// NodeAddTask constructor
    /// </summary>
    /// <param name="node">the node added</param>
    internal NodeAddTask (Norritia.WPF.Flow.Node node)
    {
      Code = Norritia.WPF.Flow.Action.NodeAdd;
      Item = node;
      AddFlow = node.AddFlow;
      // A node that is not attached has no view to restore, and Undo and Redo then do nothing.
      if (AddFlow != null) {
        previousHOffset = AddFlow.HorizontalOffset;
        previousVOffset = AddFlow.VerticalOffset;
      }
    }

    #endregion

    /// <summary>
    /// see base
    /// </summary>
    public override void Redo()
    {
      if (AddFlow == null)
        return;

      // Initialize
      Norritia.WPF.Flow.Node node = Item as Norritia.WPF.Flow.Node;

      // Save offset for an undo/redo action
      double h = AddFlow.HorizontalOffset;
      double v = AddFlow.VerticalOffset;
      // Add node again to AddFlow
      AddFlow.AddNodeInternal(node);
      // Restore offset
      AddFlow.SetHorizontalOffset(previousHOffset);
      AddFlow.SetVerticalOffset(previousVOffset);

      // Store current offset for the next undo/redo
      previousHOffset = h;
      previousVOffset = v;
    }

    /// <summary>
    /// see base
    /// </summary>
    public override void Undo()
    {
      if (AddFlow == null)
        return;

      // Initialize
      Norritia.WPF.Flow.Node node = Item as Norritia.WPF.Flow.Node;

      // Unselect the node before removing it
      if (node.IsSelected)
        node.IsSelected = false;

      // Save offset for an undo/redo action
      double h = AddFlow.HorizontalOffset;
      double v = AddFlow.VerticalOffset;
      // Remove node from the AddFlow
      AddFlow.RemoveNodeInternal(node);
      // Restore offset
      AddFlow.SetHorizontalOffset(previousHOffset);
      AddFlow.SetVerticalOffset(previousVOffset);

      // Store current offset for the next undo/redo
      previousHOffset = h;
      previousVOffset = v;
    }
  }

  #endregion
}
