/*
 * Carries the document id, page number and offset of a selected context hit to handlers of
 * ContextList.SelectedHit.
 */
namespace WebLinkControls
{
    using System;

    public sealed class SelectedHitEventArgs : EventArgs
	{
		// Public members
		public int SelectedEntryID;
		public int SelectedPageNumber;
		public int SelectedHitOffset;

		public SelectedHitEventArgs( int EntryID, int PageNumber, int Offset )
		{
			this.SelectedEntryID = EntryID;
			this.SelectedPageNumber = PageNumber;
			this.SelectedHitOffset = Offset;
		}
	};
}
