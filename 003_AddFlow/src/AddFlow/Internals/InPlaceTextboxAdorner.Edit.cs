using System.Windows.Input;

namespace AddFlow.Internals
{
    using Norritia.WPF.Flow;

    internal partial class InPlaceTextboxAdorner
    {
        /// <summary>
        /// Puts the text box over the item and gives it the focus.
        /// </summary>
        private void ShowTextBox(ContentItem item)
        {
            this.textBox = new InPlaceTextBox(this, item);
            this.child.Children.Add(this.textBox);
            this.textBox.Focus();
            Keyboard.Focus(this.textBox);
        }

        /// <summary>
        /// Ends the edit of the item. With commit, the AfterEdit handlers see the text and may
        /// change or refuse it; the item then takes it, as an undoable step. Without commit, or
        /// when refused, the item keeps its text and CancelEdit is raised.
        /// </summary>
        internal void EndEdit(ContentItem item, bool commit)
        {
            // The box losing the focus as it goes away calls this again.
            if (!item.IsEditing)
                return;
            string text = this.textBox != null ? this.textBox.Text : item.Text;
            if (commit)
            {
                AfterEditEventArgs args = this.parentFlow.RaiseAfterEdit(text, item);
                if (!args.Cancel.Cancel)
                {
                    if (args.Text != item.Text)
                    {
                        if (this.parentFlow.TaskManager.IsRecording)
                            this.parentFlow.TaskManager.SubmitTask(new ContentTextEditTask(item));
                        item.Text = args.Text;
                    }
                    item.EndEdit();
                    return;
                }
            }
            this.parentFlow.RaiseCancelEdit(text, item);
            item.CancelEdit();
        }
    }
}
