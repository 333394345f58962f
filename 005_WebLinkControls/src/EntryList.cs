/*
 * Turns a click or a programmatic selection of a row in a tabular repository listing into a
 * SelectedEntry event. SelectChild and Child_Selected build a SelectedEntryEventArgs from the
 * row's id, flags, link target, name, hit count and listing index and raise it through
 * OnSelectedEntry. SetInitialRowValues fills each EntryRow from an EntryListingBase as rows are
 * created. Concrete lists supply Reopen and may override SetListingParams and OnSorted.
 */
using System;
using System.Text;
using System.Collections.Generic;
using System.Security.Principal;
using System.Web.SessionState;
using System.Web.UI;

using Obnevio.RepositoryAccess;

namespace WebLinkControls
{
    /// <summary>
    /// Describes the entry that was selected in an Entry List.
    /// </summary>
    public sealed class SelectedEntryEventArgs : EventArgs
    {
        public int SelectedEntryID;
        public uint SelectedEntryFlags;
        public int TargetEntryID;
        public string SelectedEntryName;

        public EntryType SelectedEntryType;
        public int SearchHits;
        public int ListingIndex;

        public SelectedEntryEventArgs(int EntryID, uint Flags, int LinkTo, string Name, int HitCount, int Index)
        {
            this.SelectedEntryID = EntryID;
            this.SelectedEntryFlags = Flags;
            this.TargetEntryID = LinkTo;
            this.SelectedEntryName = Name;
            this.SearchHits = HitCount;
            this.ListingIndex = Index;

            // Virtual, alias and shortcut entries are all reported as folders, and any other flag
            // combination as a document; for example, flags with only IsShortcut set give Folder.
            if (((Flags & (uint)EntryFlags.IsVirtual) != 0) || (Flags & (uint)EntryFlags.IsAlias) != 0 || (Flags & (uint)EntryFlags.IsShortcut) != 0)
                this.SelectedEntryType = EntryType.Folder;
            else
                this.SelectedEntryType = EntryType.Document;
        }
    }

    /// <summary>
    /// EntryList uses the Obnevio RepositoryAccess feature to display the file
    /// structure of a repository.
    /// </summary>
    public abstract class EntryList : TabularList
    {
        public delegate void SelectedEventHandler(object sender, SelectedEntryEventArgs args);

        internal EntryList()
        {
        }

        #region Methods

        /// <summary>
        /// SelectChild causes the entry with Index to be selected.
        /// </summary>
        public override void SelectChild(Int32 Index)
        {
            // Index is a listing index, and subtracting StartIndex gives the displayed row; for
            // example, Index 27 with StartIndex 20 selects row 7 if fewer than ChildrenDisplayed,
            // otherwise an invalid-index exception is thrown.
            Int32 DispRow = Index - StartIndex;
            if (DispRow < ChildrenDisplayed)
            {
                ClickedEntryRowEventArgs ev = new ClickedEntryRowEventArgs();
                // The EntryList override of Child_Selected ignores these args and reads only the
                // row.
                ev.ClickedName = true;

                Child_Selected((PageableRow)ChildContainer.Controls[DispRow], ev);
            }
            else
            {
                throw new Exception(m_strings.GetString("STR_INVALID_INDEX"));
            }
        }

        /// <summary>
        /// Does nothing unless subclass overrides method
        /// </summary>
        protected virtual void SetListingParams(EntryListingBaseSettings Params)
        {
        }

        #region Base class Overrides
        protected override void Child_Selected(object sender, EventArgs e)
        {
            // The sender must be an EntryRow; the cast throws for any other control.
            EntryRow ChildRow = (EntryRow)sender;
            // raise selected event
            SelectedEntryEventArgs args = new SelectedEntryEventArgs(ChildRow.EntryID, ChildRow.EntryFlags, ChildRow.LinkTo, ChildRow.Name, ChildRow.HitCount, ChildRow.Index);
            OnSelectedEntry(args);
        }

        internal override void SetInitialRowValues(PageableRow ChildRow, object Listing, int ListingIndex)
        {
            // Without a search id, rows get an empty SearchUUID.
            SetInitialRowValues(ChildRow, Listing, ListingIndex, string.Empty);
        }

        internal void SetInitialRowValues(PageableRow ChildRow, object Listing, int ListingIndex, string searchUUID)
        {
            base.SetInitialRowValues(ChildRow, Listing, ListingIndex);
            EntryRow Row = (EntryRow)ChildRow;
            EntryListingBase eListing = (EntryListingBase)Listing;
            Row.Name = eListing.GetDatumAsString(ListingIndex, SystemColumn.CdEntryName);
            Row.EntryID = (int)eListing.GetDatum(ListingIndex, SystemColumn.Id);
            // The boxed value is unboxed as int and then reinterpreted as uint with the same bits,
            // so -1 becomes 0xFFFFFFFF.
            Row.EntryFlags = (uint)(int)eListing.GetDatum(ListingIndex, SystemColumn.EntryFlags);
            Row.Extension = eListing.GetDatumAsString(ListingIndex, SystemColumn.CdFileExtension);
            Row.SearchUUID = searchUUID;
        }
        #endregion
        #endregion

        #region Events
        public event SelectedEventHandler SelectedEntry;

        protected virtual void OnSelectedEntry(SelectedEntryEventArgs args)
        {
            // With no subscriber the selection is dropped without notice.
            if (SelectedEntry != null) SelectedEntry(this, args);
        }
        #endregion

        #region Delegated Methods
        #region Concrete Methods
        /// <summary>
        /// Show error message for a row in the list with the given EntryID
        /// </summary>
        /// <param name="EntryID">EntryID of the document to show the error message for</param>
        /// <param name="ErrorMessage">Error message to show</param>
        public void ShowError(int EntryID, string ErrorMessage)
        {
            // Stops at the first row with the matching id. Controls that are not EntryRow fail the
            // cast and are skipped by the empty catch, as is any failure inside ShowError.
            foreach (Control c in this.ChildContainer.Controls)
            {
                try
                {
                    EntryRow entryRow = (EntryRow)c;
                    if (entryRow.EntryID == EntryID)
                    {
                        entryRow.ShowError(ErrorMessage);
                        break;
                    }
                }
                catch { }
            }
        }
        #endregion

        #region Abstract Methods
        public abstract void Reopen();
        #endregion

        #region Virtual Methods
        internal virtual void OnSorted(SortEventArgs args)
        {

        }

        #endregion
        #endregion
    }
}
