/*
 * Holds the state of the folder listing currently shown on a connection and hands out a snapshot
 * of it. Callers fill the private fields through write-only setters. CurrentListingObject then
 * copies every field into a new ActiveFolderListingObject while holding the connection's
 * folder-listing lock. Assigning a different FolderListing disposes the previous one through the
 * base class helper.
 */
using System;
using Obnevio.RepositoryAccess;
using Web.Util;

namespace WebLinkControls
{
    [Serializable]
    public class ActiveFolderListing : ActiveListingBase
    {
        private FolderInfo m_Folder;
        /// <summary>
        /// Starts at -1 until FolderID is set, which matches the default of the snapshot's
        /// FolderListingID.
        /// </summary>
        private int m_FolderListingID = -1;
        private string m_name;
        private ListingColumn[] m_colTypes;
        private ListingRow[] m_results;
        private int m_entryType;
        private string m_path;
        private int m_parentId;
        /// <summary>
        /// The connection supplies the lock object that CurrentListingObject takes before reading
        /// the fields.
        /// </summary>
        public WLConnection m_conn;
        private int m_totalEntries;

        private FolderListing listing;
        public ActiveFolderListing(WLConnection conn)
        {
            this.m_conn = conn;
        }
        public ActiveFolderListingObject CurrentListingObject
        {
            get
            {
                // The snapshot is built inside the LockWrapper's using block, so the wrapper is
                // disposed when the block exits, including on the return path.
                using (LockWrapper lw = new LockWrapper(m_conn.ActiveFolderListingLock))
                {
                    // The arrays and the listing are reference types, so the snapshot shares the
                    // same instances as this holder rather than owning its own.
                    return new ActiveFolderListingObject(m_Folder, m_FolderListingID, m_name, m_colTypes, m_entryType, m_results, m_path, this.m_parentId, this.m_totalEntries, listing);
                }
            }
        }

        public int FolderID
        {
            set { this.m_FolderListingID = value; }
        }
        public string Name
        {
            set { this.m_name = value; }
        }
        public ListingColumn[] ColTypes
        {
            set { this.m_colTypes = value; }
        }
        public ListingRow[] Rows
        {
            set { this.m_results = value; }
        }
        public int EntryType
        {
            set { this.m_entryType = value; }
        }
        public string Path
        {
            set { this.m_path = value; }
        }
        public int ParentId
        {
            set { this.m_parentId = value; }
        }
        public int TotalEntries
        {
            set { this.m_totalEntries = value; }
        }
        public FolderListing Listing
        {
            set
            {
                // The reference check keeps a re-assignment of the same listing from disposing the
                // instance that is about to be stored again.
                if (!object.ReferenceEquals(this.listing, value))
                {
                    DisposeListingObject(this.listing);
                }
                this.listing = value;
            }
        }
    }
    /// <summary>
    /// A plain public-field record of the values that CurrentListingObject passes to it, in
    /// constructor parameter order.
    /// </summary>
    public class ActiveFolderListingObject
    {
        public FolderInfo Folder;
        public int FolderListingID = -1;
        public string Name;
        public ListingColumn[] ColTypes;
        public ListingRow[] Results;
        public int EntryType;
        public string Path;
        public int ParentId;
        public int TotalEntries;
        public FolderListing Listing;
        public ActiveFolderListingObject(FolderInfo folder, int folderListingID, string folderName,
            ListingColumn[] coltypes, int entryType, ListingRow[] rows, string path, int parentId, int totalEntries,
            FolderListing listing)
        {
            Folder = folder;
            FolderListingID = folderListingID;
            Name = folderName;
            ColTypes = coltypes;
            EntryType = entryType;
            Results = rows;
            Path = path;
            ParentId = parentId;
            TotalEntries = totalEntries;
            Listing = listing;
        }
    }
}
