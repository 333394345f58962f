/*
 * Event data holding two flags for whether a row's name or its hits were clicked; both start
 * false.
 */
namespace WebLinkControls
{
    using System;

    internal class ClickedEntryRowEventArgs : EventArgs
    {
        internal ClickedEntryRowEventArgs()
        {
            this.ClickedName = false;
            this.ClickedHits = false;
        }
        internal bool ClickedName;
        internal bool ClickedHits;
    }

}
