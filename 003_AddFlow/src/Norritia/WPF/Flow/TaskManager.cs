using System;
using System.Collections.Generic;

namespace Norritia.WPF.Flow
{
  /// <summary>
  /// Undo/redo manager of the control. It keeps the history of the tasks (the undo steps) done
  /// on the diagram. The tasks submitted between StartAction and the matching EndAction form one
  /// group, which Undo and Redo treat as one step.
  /// </summary>
  public class TaskManager
  {
    #region Fields

    // Done tasks first, then the undone ones that Redo can do again
    List<Task> tasks = new List<Task>();
    // Number of done tasks
    int position = 0;
    // Nesting depth of StartAction/EndAction, and the group they open
    int actionDepth = 0;
    Action actionCode = Action.None;
    int groupCounter = 0;
    bool skipUndo = false;
    // True while Undo or Redo runs: the tasks then call the same methods that record tasks
    bool isRunning = false;
    // Task set aside by SetLatestCodeNone, with the code it had
    Task mergeTask = null;
    Action mergeCode = Action.None;

    #endregion

    #region Properties

    /// <summary>
    /// True when submitted tasks are recorded: not while SkipUndo is set, nor while Undo or Redo
    /// runs.
    /// </summary>
    public bool IsRecording {
      get { return !skipUndo && !isRunning; }
    }

    /// <summary>
    /// Switches the recording of tasks off while it is true
    /// </summary>
    public bool SkipUndo {
      get { return skipUndo; }
      set { skipUndo = value; }
    }

    /// <summary>
    /// Number of tasks that Undo can undo
    /// </summary>
    public int TaskCount {
      get { return position; }
    }

    public bool CanUndo {
      get { return position > 0; }
    }

    public bool CanRedo {
      get { return position < tasks.Count; }
    }

    #endregion

    #region Actions

    /// <summary>
    /// True while an action opened by StartAction is not yet ended
    /// </summary>
    internal bool IsActionStarted ()
    {
      return actionDepth > 0;
    }

    /// <summary>
    /// Opens an action: the tasks submitted until the matching EndAction form one group with
    /// this code. A nested StartAction joins the action already open.
    /// </summary>
    internal void StartAction (Action code)
    {
      if (actionDepth == 0) {
        actionCode = code;
        groupCounter++;
      }
      actionDepth++;
    }

    /// <summary>
    /// Ends the action opened by the matching StartAction. With no action open it does nothing.
    /// </summary>
    internal void EndAction ()
    {
      if (actionDepth == 0)
        return;
      actionDepth--;
      if (actionDepth == 0)
        actionCode = Action.None;
    }

    #endregion

    #region Tasks

    /// <summary>
    /// Records a task that has just been done. The undone tasks waiting for Redo are dropped.
    /// </summary>
    internal void SubmitTask (Task task)
    {
      if (task == null || !IsRecording)
        return;
      tasks.RemoveRange(position, tasks.Count - position);
      if (actionDepth > 0) {
        task.Group = groupCounter;
        task.GroupCode = actionCode;
      }
      tasks.Add(task);
      position++;
    }

    /// <summary>
    /// True when there is no latest task or when its action is not the given one
    /// </summary>
    internal bool IsLatestTaskNotEqualTo (Action code)
    {
      return position == 0 || tasks[position - 1].GetEffectiveAction() != code;
    }

    /// <summary>
    /// Starts merging a run of changes of one kind: when the latest task has this code, it is set
    /// aside (its code becomes None) until PopTaskFromQueue, so that the next task of the same
    /// item and kind can be merged into it.
    /// </summary>
    internal void SetLatestCodeNone (Action code)
    {
      if (!IsRecording || mergeTask != null)
        return;
      if (position > 0 && tasks[position - 1].Code == code) {
        mergeTask = tasks[position - 1];
        mergeCode = code;
        mergeTask.Code = Action.None;
      }
    }

    /// <summary>
    /// Ends what SetLatestCodeNone started. When the task submitted since is of the same item,
    /// kind and group as the task set aside, it is taken off the history: the task set aside
    /// already undoes the whole run, back to the state before its first change. The task set
    /// aside gets its code back.
    /// </summary>
    internal void PopTaskFromQueue ()
    {
      if (mergeTask == null)
        return;
      if (position > 1 && tasks[position - 2] == mergeTask) {
        Task latest = tasks[position - 1];
        if (latest.Item == mergeTask.Item && latest.Code == mergeCode && latest.Group == mergeTask.Group) {
          tasks.RemoveAt(position - 1);
          position--;
        }
      }
      mergeTask.Code = mergeCode;
      mergeTask = null;
      mergeCode = Action.None;
    }

    /// <summary>
    /// Undoes the latest task, or the whole group it belongs to
    /// </summary>
    public void Undo ()
    {
      if (position == 0)
        return;
      isRunning = true;
      try {
        int group = tasks[position - 1].Group;
        do {
          position--;
          tasks[position].Undo();
        } while (group != 0 && position > 0 && tasks[position - 1].Group == group);
      }
      finally {
        isRunning = false;
      }
    }

    /// <summary>
    /// Does again the latest undone task, or the whole group it belongs to
    /// </summary>
    public void Redo ()
    {
      if (position == tasks.Count)
        return;
      isRunning = true;
      try {
        int group = tasks[position].Group;
        do {
          tasks[position].Redo();
          position++;
        } while (group != 0 && position < tasks.Count && tasks[position].Group == group);
      }
      finally {
        isRunning = false;
      }
    }

    /// <summary>
    /// Forgets every task
    /// </summary>
    public void Clear ()
    {
      tasks.Clear();
      position = 0;
      actionDepth = 0;
      actionCode = Action.None;
      mergeTask = null;
      mergeCode = Action.None;
    }

    #endregion
  }
}
