/*
 * Plain serializable data holders, each with public fields, an empty constructor and no logic.
 * Several nest others: MetaData holds EntryFieldInfo, LinkGroupInfo and
 * DocumentRelationshipEntryInfo items, and LinkGroupInfo holds LinkGroupEntryInfo items.
 * FolderListingInfo holds ListingColumn and ListingRow arrays, ListingRow holds EntryFieldInfo and
 * EntryTagInfo arrays, and ColumnInfo holds Col items. After the empty constructor every array and
 * string is null, numbers are 0 and flags are false until filled.
 */
using System;

namespace WebLinkControls
{
    #region ExportReason
    /// <summary>
    /// Field names are part of the binary serialized form, so renaming a field breaks reading data
    /// stored under the old name.
    /// </summary>
    [Serializable]
    public class ExportReason
    {
        public string name;
        public int id;

        public ExportReason()
        {
        }
    }
    #endregion

    #region ExportingInfo
    [Serializable]
    public class ExportingInfo
    {
        public bool hasExportRights;
        public bool downloadEntriesAsZip;

        public ExportingInfo()
        {
        }
    }
    #endregion

    #region HyperLinkInfo
    [Serializable]
    public class HyperLinkInfo
    {
        public string text;
        /// <summary>
        /// matches and matchLocations are separate arrays. Nothing here ties their lengths
        /// together, so code pairing them by index must keep them aligned.
        /// </summary>
        public string[] matches;
        /// <summary>
        /// Jagged: each outer element is its own RectangleInfo array, so inner arrays may differ in
        /// length or be null.
        /// </summary>
        public RectangleInfo[][] matchLocations;

        public HyperLinkInfo()
        {
        }
    }
    #endregion

    #region P_DocumentInfo
    [Serializable]
    public class P_DocumentInfo
    {
        public int pageCount;
        public bool isEdoc;

        public P_DocumentInfo()
        {
        }
    }
    #endregion

    #region ColumnInfo
    [Serializable]
    public class ColumnInfo
    {
         public string[] colHeaders;
         public Col[][] cols;

         public ColumnInfo()
         {
         }

    }
        #endregion
    #region Column
    [Serializable]
    public class Col
    {
        public string name;
        public string displayName;
        public bool isPrimarySortColumn;
        public int sortPriority;
        /// <summary>
        /// The sort direction uses an enum from an external utility library, so that assembly must
        /// be available wherever this type is deserialized.
        /// </summary>
        public Obnevio.WebAccess.Common.Util.ColumnDisplaySortOrderEnum sortOrder;

        public Col()
        {
        }
    }
    #endregion
    #region EntryTagInfo

    [Serializable]
    public class EntryTagInfo
    {
        public string name;
        public string displayName;
        public int id;
        public bool isSecure;
        public string watermarkText;

        public EntryTagInfo()
        {
        }
    }
    #endregion
    #region BreadcrumbEntry
    [Serializable]
    public class BreadcrumbEntry
    {
        public string name;
        public int id;

        public BreadcrumbEntry()
        {
        }
    }
    #endregion
    #region EntryFieldInfo
    [Serializable]
    public class EntryFieldInfo
    {
        public string name;
        public string[] values;
        public bool isMvfg;
        
        public EntryFieldInfo()
        {
        }

    }
    #endregion
    #region LinkGroupEntryInfo
    [Serializable]
    public class LinkGroupEntryInfo
    {
        public int linkNum;
        public string name;
        public int id;
        /// <summary>
        /// Dates are kept as strings, here and in MetaData, so formatting happens when the object
        /// is filled.
        /// </summary>
        public string lastModified;
        public string path;
        public string comment;
        public string extension;
        public string mimeType;
        public string mediaHandlerUrl;

        public LinkGroupEntryInfo()
        {
        }
    }
    #endregion
    #region LinkGroupInfo
    [Serializable]
    public class LinkGroupInfo
    {
        public string name;
        public LinkGroupEntryInfo[] entries;
        public LinkGroupInfo()
        {
        }
    }
    #endregion
    #region DocumentRelationshipEntryInfo
    [Serializable]
    public class DocumentRelationshipEntryInfo
    {
        public string name;
        public string path;
        public int id;
        public string relationship;
        /// <summary>
        /// Uses the repository library's EntryType enum, unlike the int type fields of
        /// ListingColumn and ListingRow.
        /// </summary>
        public Obnevio.RepositoryAccess.EntryType type;
        public string extension;
        public string mediaHandlerUrl;

        public DocumentRelationshipEntryInfo()
        {
        }
    }
    #endregion
    #region MetaData info class
    /// <summary>
    /// Object to hold metadata information.
    /// </summary>
    [Serializable]
    public class MetaData
    {
        public string templateName;
        public string localizedName;
        public string modified;
        public string created;
        public string path;
        public int[] tagIds;
        public EntryFieldInfo[] fInfo;
        public LinkGroupInfo linkGroup;
        public DocumentRelationshipEntryInfo[] documentRelationships;
        public string err;

        public MetaData()
        {
        }
    }
    #endregion
    #region ListingColumn
    [Serializable]
    public class ListingColumn
    {
        /// <summary>
        /// columnType is declared here, but the type field below is an int. That field holds
        /// whatever integer the filling code assigns.
        /// </summary>
        public enum columnType { ATTRIBUTE, FIELD }
        public string displayName;
        public string name;
        public int type;
        public bool isNumeric;
        public bool hidden;
        public bool multiValue;
        public int width;
        public ListingColumn()
        {
        }
    }
    #endregion
    #region SearchListingColumn
    [Serializable]
    public class SearchListingColumn
    {
        public string displayName;
        public string name;
        /// <summary>
        /// type is object here, unlike ListingColumn's int, so any value placed in it must be
        /// serializable for binary serialization to succeed.
        /// </summary>
        public object type;
        public bool isNumeric;
        public bool hidden;
        public bool multiValue;
        public int width;

        public SearchListingColumn()
        {
        }
    }
    #endregion
    #region ListingRow
    [Serializable]
    public class ListingRow
    {
        public string name;
        public int entryId;
        public int type;
        public int shortcutTargetId;
        public int targetType;
        public string pathToImage;
        public string iconClass;
        public string extension;
        public System.Collections.Generic.List<string>[] multiValueFields;
        public bool isEdoc;
        public string entryProperties;
        /// <summary>
        /// ContextHit comes from the repository library and must be serializable for a row to
        /// serialize.
        /// </summary>
        public Obnevio.RepositoryAccess.ContextHit[] contexthits;
        public EntryFieldInfo[] metadata;
        public int thumbnailPageCount;
        public string mediaMimeType;
        public string mediaHandlerUrl;
        public EntryTagInfo[] tags;
        /// <summary>
        /// Each element of data must be of a serializable type, or binary serialization of the row
        /// fails.
        /// </summary>
        public Object[] data;

        public ListingRow()
        {
        }
    }
    #endregion
    #region FolderListingInfo
    // Holds all information displayed in WebLink's folder listing
    [Serializable]
    public class FolderListingInfo
    {
        public string name;
        public int folderId;
        public ListingColumn[] colTypes;
        public ListingRow[] results;
        public bool failed;
        public string errMsg;
        public int entryType;
        public string path;
        public int parentId;
        public bool showColumnPicker;
        /// <summary>
        /// Nothing here ties totalEntries to results.Length, so the two can differ.
        /// </summary>
        public int totalEntries;
        public bool sortAscending;
        public string sortColumn;

        public FolderListingInfo()
        {
        }
    }
    #endregion
    #region OpenSettings
    [Serializable]
    public class OpenSettings
    {
        public bool openPdfInDocViewer;
        public bool openEdocInDocViewer;
        public bool streamMedia;

        public OpenSettings()
        {
        }
    }
    #endregion
}
