using System;
using System.Windows;
using System.Windows.Controls;
using System.ComponentModel;

namespace Norritia.WPF.Flow
{
    /// <summary>
    /// The EventArgs class used for the DstChanged event
    /// </summary>
    public class DstChangedEventArgs : EventArgs
    {
        /// <summary>
        /// Link and OldDst are set only inside the library; handlers read them and may cancel
        /// through Cancel.
        /// </summary>
        private Link link = null;
        private Node oldDst = null;
        private CancelEventArgs cancel;

        public DstChangedEventArgs(Link link, Node oldDst)
        {
            // Starts uncancelled, so the change goes ahead unless a handler sets Cancel.Cancel to
            // true.
            this.cancel = new CancelEventArgs(false);
            this.Link = link;
            this.OldDst = oldDst;
        }

        public Link Link
        {
            get { return this.link; }
            internal set { this.link = value; }
        }

        public Node OldDst
        {
            get { return this.oldDst; }
            internal set { this.oldDst = value; }
        }

        /// <summary>
        /// The setter can swap in another CancelEventArgs; the raiser should read this property
        /// after handlers run, not keep the first instance.
        /// </summary>
        public CancelEventArgs Cancel
        {
            get { return this.cancel; }
            set { this.cancel = value; }
        }
    }

    /// <summary>
    /// The EventArgs class used for the OrgChanged event
    /// </summary>
    public class OrgChangedEventArgs : EventArgs
    {
        /// <summary>
        /// Same shape as DstChangedEventArgs, carrying the origin node the link had before the
        /// change.
        /// </summary>
        private Link link = null;
        private Node oldOrg = null;
        private CancelEventArgs cancel;

        public OrgChangedEventArgs(Link link, Node oldOrg)
        {
            this.cancel = new CancelEventArgs(false);
            this.Link = link;
            this.OldOrg = oldOrg;
        }

        public Link Link
        {
            get { return this.link; }
            internal set { this.link = value; }
        }

        public Node OldOrg
        {
            get { return this.oldOrg; }
            internal set { this.oldOrg = value; }
        }

        public CancelEventArgs Cancel
        {
            get { return this.cancel; }
            set { this.cancel = value; }
        }
    }

    /// <summary>
    /// The EventArgs class used for the SelectedItemsLayouting event
    /// </summary>
    public class SelectedItemsLayoutingEventArgs : EventArgs
    {
        /// <summary>
        /// Carries no data besides the cancel flag; a handler cancels the layout by setting
        /// Cancel.Cancel.
        /// </summary>
        private CancelEventArgs cancel;

        public SelectedItemsLayoutingEventArgs()
        {
            this.cancel = new CancelEventArgs(false);
        }

        public CancelEventArgs Cancel
        {
            get { return this.cancel; }
            set { this.cancel = value; }
        }
    }

    /// <summary>
    /// The EventArgs class used for the SelectedItemsRotating event
    /// </summary>
    public class SelectedItemsRotatingEventArgs : EventArgs
    {
        /// <summary>
        /// Only the cancel flag; setting Cancel.Cancel to true stops the rotation.
        /// </summary>
        private CancelEventArgs cancel;

        public SelectedItemsRotatingEventArgs()
        {
            this.cancel = new CancelEventArgs(false);
        }

        public CancelEventArgs Cancel
        {
            get { return this.cancel; }
            set { this.cancel = value; }
        }
    }

    /// <summary>
    /// The EventArgs class used for the SelectedLinkStretching event
    /// </summary>
    public class SelectedLinkStretchingEventArgs : RoutedEventArgs
    {
        /// <summary>
        /// Derives from RoutedEventArgs rather than EventArgs, unlike the other argument classes
        /// here, so it can travel as routed event data.
        /// </summary>
        private Link link = null;
        private CancelEventArgs cancel;

        public SelectedLinkStretchingEventArgs(Link link)
        {
            this.Link = link;
            this.cancel = new CancelEventArgs(false);
        }

        public Link Link
        {
            get { return this.link; }
            internal set { this.link = value; }
        }

        public CancelEventArgs Cancel
        {
            get { return this.cancel; }
            set { this.cancel = value; }
        }
    }
}
