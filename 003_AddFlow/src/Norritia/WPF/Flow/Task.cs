using System;

namespace Norritia.WPF.Flow
{
  #region Definitions of Task class and its derived classes

  /// <summary>
  /// Base class of the undo/redo tasks
  /// </summary>
  public abstract class Task
  {
    #region Fields

    // Member of this class
    AddFlow addflow;
    Item item;
    Action groupcode = Action.None;
    int groupcounter = 0;
    Action code = Action.None;

    #endregion

    #region Constructors

    /// <summary>
    /// Constructor of this base class
    /// </summary>
    public Task ()
    {
      // The task starts ungrouped; GetEffectiveAction then returns Code.
      Group = 0;
      GroupCode = Action.None;
      Code = Action.None;
    }

    #endregion

    #region Properties

    internal AddFlow AddFlow {
      get { return addflow; } 
      set { addflow = value; } 
    }

    internal Item Item {
      get { return item; } 
      set { item = value; }
    }

    internal Action GroupCode {
      get { return groupcode; }
      set { groupcode = value; }
    }

    internal int Group {
      get { return groupcounter; }
      set { groupcounter = value; }
    }

    /// <summary>
    /// Action original value
    /// </summary>
    public Action Code {
      get { return code; } 
      set { code = value; }
    }
    
    // Get the task code which depends upon current group state
    internal Action GetEffectiveAction () {
      // When the task belongs to a group, the group's action takes the place of the task's own
      // code.
      if (GroupCode == Action.None)
        return Code;
      return GroupCode;
    }

    #endregion

    #region Virtual methods

    /// <summary>
    /// Redo action
    /// </summary>
    public virtual void Redo ()
    {
    }

    /// <summary>
    /// Undo action
    /// </summary>
    public virtual void Undo ()
    {
    }

    #endregion
  }

  #endregion
}
