using System.Windows;

namespace AddFlow.Internals
{
    /// <summary>
    /// Only holds a position that nothing in this file reads.
    /// </summary>
    internal class DragState
    {
        private Point position;
    }
}
