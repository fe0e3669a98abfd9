using System.Collections.Generic;
using Norritia.WPF.Flow;
using Xunit;
using FlowAction = Norritia.WPF.Flow.Action;

namespace Norritia.WPF.Flow.Tests
{
    /// <summary>
    /// The rules of the control's undo manager: groups, order, recording off while undoing and the
    /// redo part dropped by a new task. (Merging a run of changes compares the tasks' items, and
    /// Item, which holds WPF values, cannot be loaded without WPF.)
    /// </summary>
    public class TaskManagerTests
    {
        /// <summary>
        /// An undo step that writes what it does into a log; it may also submit a task while it
        /// runs, as the control's steps do when they call the control's own methods.
        /// </summary>
        private class LoggedTask : Task
        {
            private readonly string name;
            private readonly List<string> log;
            private readonly TaskManager resubmitTo;

            public LoggedTask(string name, List<string> log, FlowAction code = FlowAction.ItemLayout, TaskManager resubmitTo = null)
            {
                this.name = name;
                this.log = log;
                this.resubmitTo = resubmitTo;
                Code = code;
            }

            public override void Undo()
            {
                log.Add("undo " + name);
                if (resubmitTo != null)
                    resubmitTo.SubmitTask(new LoggedTask(name + "'", log));
            }

            public override void Redo()
            {
                log.Add("redo " + name);
                if (resubmitTo != null)
                    resubmitTo.SubmitTask(new LoggedTask(name + "'", log));
            }
        }

        [Fact]
        public void UndoTakesBackAWholeActionInReverseOrderAndRedoDoesItAgainInOrder()
        {
            List<string> log = new List<string>();
            TaskManager tm = new TaskManager();
            tm.SubmitTask(new LoggedTask("a", log));
            tm.StartAction(FlowAction.DeleteSel);
            tm.SubmitTask(new LoggedTask("b", log));
            tm.SubmitTask(new LoggedTask("c", log));
            tm.EndAction();

            tm.Undo();
            Assert.Equal(new[] { "undo c", "undo b" }, log);
            Assert.Equal(1, tm.TaskCount);

            tm.Redo();
            Assert.Equal(new[] { "undo c", "undo b", "redo b", "redo c" }, log);
            Assert.Equal(3, tm.TaskCount);
            Assert.False(tm.CanRedo);
        }

        [Fact]
        public void TasksGroupedInAnActionTakeItsCode()
        {
            TaskManager tm = new TaskManager();
            LoggedTask t = new LoggedTask("a", new List<string>(), FlowAction.NodeRemove);
            tm.StartAction(FlowAction.DeleteSel);
            tm.SubmitTask(t);
            tm.EndAction();

            Assert.Equal(FlowAction.DeleteSel, t.GetEffectiveAction());
            Assert.False(tm.IsLatestTaskNotEqualTo(FlowAction.DeleteSel));
        }

        [Fact]
        public void ANestedActionJoinsTheOuterOneAndAStrayEndActionDoesNothing()
        {
            List<string> log = new List<string>();
            TaskManager tm = new TaskManager();
            tm.EndAction();
            tm.StartAction(FlowAction.NodeRemove);
            tm.StartAction(FlowAction.LinkRemove);
            tm.SubmitTask(new LoggedTask("link", log));
            tm.EndAction();
            Assert.True(tm.IsActionStarted());
            tm.SubmitTask(new LoggedTask("node", log));
            tm.EndAction();
            Assert.False(tm.IsActionStarted());

            tm.Undo();
            Assert.Equal(new[] { "undo node", "undo link" }, log);
            Assert.Equal(0, tm.TaskCount);
        }

        [Fact]
        public void NothingIsRecordedWhileUndoOrRedoRuns()
        {
            List<string> log = new List<string>();
            TaskManager tm = new TaskManager();
            tm.SubmitTask(new LoggedTask("a", log, FlowAction.ItemLayout, tm));

            tm.Undo();
            Assert.Equal(0, tm.TaskCount);
            Assert.True(tm.CanRedo);
            Assert.True(tm.IsRecording);

            tm.Redo();
            Assert.Equal(1, tm.TaskCount);
            Assert.False(tm.CanRedo);
        }

        [Fact]
        public void ANewTaskAfterUndoDropsWhatRedoCouldDo()
        {
            List<string> log = new List<string>();
            TaskManager tm = new TaskManager();
            tm.SubmitTask(new LoggedTask("a", log));
            tm.SubmitTask(new LoggedTask("b", log));
            tm.Undo();
            tm.SubmitTask(new LoggedTask("c", log));

            Assert.False(tm.CanRedo);
            Assert.Equal(2, tm.TaskCount);
            tm.Undo();
            tm.Undo();
            Assert.Equal(new[] { "undo b", "undo c", "undo a" }, log);
        }

        [Fact]
        public void SkipUndoStopsTheRecording()
        {
            TaskManager tm = new TaskManager();
            tm.SkipUndo = true;
            tm.SubmitTask(new LoggedTask("a", new List<string>()));
            Assert.Equal(0, tm.TaskCount);
            tm.SkipUndo = false;
            tm.SubmitTask(new LoggedTask("b", new List<string>()));
            Assert.Equal(1, tm.TaskCount);
        }

        [Fact]
        public void ClearForgetsEverything()
        {
            TaskManager tm = new TaskManager();
            tm.StartAction(FlowAction.ZOrder);
            tm.SubmitTask(new LoggedTask("a", new List<string>()));
            tm.Clear();

            Assert.Equal(0, tm.TaskCount);
            Assert.False(tm.CanUndo);
            Assert.False(tm.CanRedo);
            Assert.False(tm.IsActionStarted());
        }
    }
}
