using System;
using System.Windows;
using System.ComponentModel;

namespace Norritia.WPF.Flow
{
    /// <summary>
    /// Delegate through which the control hands the content of an item's tooltip to its
    /// ShowItemTooltip event
    /// </summary>
    internal delegate void ToolTipContentProviderDelegate(object content);

    /// <summary>
    /// The EventArgs class used for the SelectionChanged event
    /// </summary>
    public class SelectionChangedEventArgs : EventArgs
    {
        private Item item;

        public SelectionChangedEventArgs(Item item)
        {
            this.item = item;
        }

        /// <summary>
        /// The item whose selection changed
        /// </summary>
        public Item Item
        {
            get { return this.item; }
        }
    }

    /// <summary>
    /// The EventArgs class used for the NodeCreating event
    /// </summary>
    public class NodeCreatingEventArgs : EventArgs
    {
        private Rect bounds;
        private CancelEventArgs cancel = new CancelEventArgs(false);

        public NodeCreatingEventArgs(Rect bounds)
        {
            this.bounds = bounds;
        }

        public Rect Bounds
        {
            get { return this.bounds; }
        }

        public CancelEventArgs Cancel
        {
            get { return this.cancel; }
            set { this.cancel = value; }
        }
    }

    /// <summary>
    /// The EventArgs class used for the NodeCreated event
    /// </summary>
    public class NodeCreatedEventArgs : EventArgs
    {
        private Node node;

        public NodeCreatedEventArgs(Node node)
        {
            this.node = node;
        }

        public Node Node
        {
            get { return this.node; }
        }
    }

    /// <summary>
    /// The EventArgs class used for the NodeDeleting event
    /// </summary>
    public class NodeDeletingEventArgs : EventArgs
    {
        private Node node;
        private CancelEventArgs cancel = new CancelEventArgs(false);

        public NodeDeletingEventArgs(Node node)
        {
            this.node = node;
        }

        public Node Node
        {
            get { return this.node; }
        }

        public CancelEventArgs Cancel
        {
            get { return this.cancel; }
            set { this.cancel = value; }
        }
    }

    /// <summary>
    /// The EventArgs class used for the NodeDeleted event
    /// </summary>
    public class NodeDeletedEventArgs : EventArgs
    {
        private Node node;

        public NodeDeletedEventArgs(Node node)
        {
            this.node = node;
        }

        public Node Node
        {
            get { return this.node; }
        }
    }

    /// <summary>
    /// The EventArgs class used for the CaptionCreating event
    /// </summary>
    public class CaptionCreatingEventArgs : EventArgs
    {
        private Rect bounds;
        private CancelEventArgs cancel = new CancelEventArgs(false);

        public CaptionCreatingEventArgs(Rect bounds)
        {
            this.bounds = bounds;
        }

        public Rect Bounds
        {
            get { return this.bounds; }
        }

        public CancelEventArgs Cancel
        {
            get { return this.cancel; }
            set { this.cancel = value; }
        }
    }

    /// <summary>
    /// The EventArgs class used for the CaptionCreated event
    /// </summary>
    public class CaptionCreatedEventArgs : EventArgs
    {
        private Caption caption;

        public CaptionCreatedEventArgs(Caption caption)
        {
            this.caption = caption;
        }

        public Caption Caption
        {
            get { return this.caption; }
        }
    }

    /// <summary>
    /// The EventArgs class used for the CaptionDeleting event
    /// </summary>
    public class CaptionDeletingEventArgs : EventArgs
    {
        private Caption caption;
        private CancelEventArgs cancel = new CancelEventArgs(false);

        public CaptionDeletingEventArgs(Caption caption)
        {
            this.caption = caption;
        }

        public Caption Caption
        {
            get { return this.caption; }
        }

        public CancelEventArgs Cancel
        {
            get { return this.cancel; }
            set { this.cancel = value; }
        }
    }

    /// <summary>
    /// The EventArgs class used for the CaptionDeleted event
    /// </summary>
    public class CaptionDeletedEventArgs : EventArgs
    {
        private Caption caption;

        public CaptionDeletedEventArgs(Caption caption)
        {
            this.caption = caption;
        }

        public Caption Caption
        {
            get { return this.caption; }
        }
    }

    /// <summary>
    /// The EventArgs class used for the LinkCreating event
    /// </summary>
    public class LinkCreatingEventArgs : EventArgs
    {
        private Node org;
        private Node dst;
        private CancelEventArgs cancel = new CancelEventArgs(false);

        public LinkCreatingEventArgs(Node org, Node dst)
        {
            this.org = org;
            this.dst = dst;
        }

        public Node Org
        {
            get { return this.org; }
        }

        public Node Dst
        {
            get { return this.dst; }
        }

        public CancelEventArgs Cancel
        {
            get { return this.cancel; }
            set { this.cancel = value; }
        }
    }

    /// <summary>
    /// The EventArgs class used for the LinkCreated event
    /// </summary>
    public class LinkCreatedEventArgs : EventArgs
    {
        private Link link;

        public LinkCreatedEventArgs(Link link)
        {
            this.link = link;
        }

        public Link Link
        {
            get { return this.link; }
        }
    }

    /// <summary>
    /// The EventArgs class used for the LinkDeleting event
    /// </summary>
    public class LinkDeletingEventArgs : EventArgs
    {
        private Link link;
        private CancelEventArgs cancel = new CancelEventArgs(false);

        public LinkDeletingEventArgs(Link link)
        {
            this.link = link;
        }

        public Link Link
        {
            get { return this.link; }
        }

        public CancelEventArgs Cancel
        {
            get { return this.cancel; }
            set { this.cancel = value; }
        }
    }

    /// <summary>
    /// The EventArgs class used for the LinkDeleted event
    /// </summary>
    public class LinkDeletedEventArgs : EventArgs
    {
        private Link link;

        public LinkDeletedEventArgs(Link link)
        {
            this.link = link;
        }

        public Link Link
        {
            get { return this.link; }
        }
    }

    /// <summary>
    /// The EventArgs class used for the Error event
    /// </summary>
    public class ErrorEventArgs : EventArgs
    {
        private ErrorEventType errorType;

        public ErrorEventArgs(ErrorEventType errorType)
        {
            this.errorType = errorType;
        }

        public ErrorEventType ErrorType
        {
            get { return this.errorType; }
        }
    }

    /// <summary>
    /// The EventArgs class used for the BeforeEdit event; a handler cancels the edit through
    /// Cancel
    /// </summary>
    public class BeforeEditEventArgs : EventArgs
    {
        private ContentItem item;
        private CancelEventArgs cancel = new CancelEventArgs(false);

        public BeforeEditEventArgs(ContentItem item)
        {
            this.item = item;
        }

        public ContentItem Item
        {
            get { return this.item; }
        }

        public CancelEventArgs Cancel
        {
            get { return this.cancel; }
            set { this.cancel = value; }
        }
    }

    /// <summary>
    /// The EventArgs class used for the AfterEdit event. Text holds the edited text; a handler
    /// can change it, or reject the edit through Cancel.
    /// </summary>
    public class AfterEditEventArgs : EventArgs
    {
        private string text;
        private ContentItem item;
        private CancelEventArgs cancel = new CancelEventArgs(false);

        public AfterEditEventArgs(string text, ContentItem item)
        {
            this.text = text;
            this.item = item;
        }

        public string Text
        {
            get { return this.text; }
            set { this.text = value; }
        }

        public ContentItem Item
        {
            get { return this.item; }
        }

        public CancelEventArgs Cancel
        {
            get { return this.cancel; }
            set { this.cancel = value; }
        }
    }

    /// <summary>
    /// The EventArgs class used for the CancelEdit event
    /// </summary>
    public class CancelEditEventArgs : EventArgs
    {
        private string text;
        private ContentItem item;

        public CancelEditEventArgs(string text, ContentItem item)
        {
            this.text = text;
            this.item = item;
        }

        /// <summary>
        /// The text that was in the editor when the edit was cancelled
        /// </summary>
        public string Text
        {
            get { return this.text; }
        }

        public ContentItem Item
        {
            get { return this.item; }
        }
    }

    /// <summary>
    /// Routed event data of the ShowItemTooltip event
    /// </summary>
    internal class ItemTooltipEventArgs : RoutedEventArgs
    {
        private object content;

        internal ItemTooltipEventArgs(RoutedEvent routedEvent, object content)
            : base(routedEvent)
        {
            this.content = content;
        }

        internal object Content
        {
            get { return this.content; }
        }
    }
}
