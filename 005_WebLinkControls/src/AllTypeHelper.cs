using System;

namespace WebLinkControls
{
    /// <summary>
    /// Random access to a byte source of known length.
    /// </summary>
    internal interface IStream
    {
        long DataLength { get; }
        /// <summary>
        /// Reads the bytes between start and end.
        /// </summary>
        byte[] Read(long start, long end);
    }
}

namespace WebLinkControls
{
    using System;

    /// <summary>
    /// Fixed values 0 to 2 for each display option; keep them when adding members.
    /// </summary>
    [Serializable]
    public enum DisplayType
    {
        SHOW_ALWAYS = 0,
        SHOW_MINIMIZED = 1,
        SHOW_NONE = 2,
        DISPLAY_PIN = SHOW_ALWAYS
    }
}

namespace WebLinkControls
{
    /// <summary>
    /// Serializable with implicit values 0, 1 and 2, so reordering members changes stored values.
    /// </summary>
    [Serializable]
    public enum SortOrder
    {
        Ascending,
        Descending,
        None
    }

    /// <summary>
    /// Flag bits may be combined; 0x0004, 0x0008 and 0x0020 are left unused.
    /// </summary>
    [Flags]
    public enum EntryFlag
    {
        /// <summary>
        /// Entry has been indexed.
        /// </summary>
        IsIndexed = 0x0001,

        /// <summary>
        /// Entry supports own filtering.
        /// </summary>
        UsesOwnFilter = 0x0002,

        /// <summary>
        /// Entry is a document.
        /// </summary>
        IsEdoc = 0x0010,

        /// <summary>
        /// Entry is a record folder.
        /// </summary>
        IsRecordFolder = 0x0040,

        /// <summary>
        /// Entry is a record series.
        /// </summary>
        IsRecordSeries = 0x0080,

        /// <summary>
        /// Entry is a regular folder.
        /// </summary>
        IsFolder = 0x0100,
    }

    public enum HelpLinkEnum
    {
        Browse,
        Search,
        CustomSearch,
        DocView,
        MobileDocView,
        MyWebLink,
        Welcome
    };

    /// <summary>
    /// the Ocr state of document
    /// </summary>
    public enum Ocr_State
    {
        /// <summary>
        /// document pages is 0, all pages are bitmap page type
        /// </summary>
        OCR_NO_PAGES = 0,
        /// <summary>
        /// none pages of document have ocr text
        /// </summary>
        OCR_NONE = 1,
        /// <summary>
        /// at least one page of document have ocr text
        /// </summary>
        OCR_SOME = 2,
        /// <summary>
        /// all pages of document have ocr text
        /// </summary>
        OCR_ALL = 3
    }
}


namespace WebLinkControls
{
    using System;

    /// <summary>
    /// COLUMN_TYPE_ENTRYTYPE_INV keeps the explicit value 3.
    /// </summary>
    public enum ColType
    {
        System = 0,
        UserDefined = 1,
        RecycleBin = 2,
        COLUMN_TYPE_ENTRYTYPE_INV = 3
    }

    /// <summary>
    /// Entry properties that can be shown.
    /// </summary>
    public enum EntryPropertiesEnum
    {
        /// <summary>
        /// Page count
        /// </summary>
        SHOW_PAGE_COUNT = 0,

        /// <summary>
        /// Document size
        /// </summary>
        SHOW_DOCUMENT_SIZE = 1,

        /// <summary>
        /// Creation date
        /// </summary>
        SHOW_CREATION_DATE = 2,

        /// <summary>
        /// Last Modified date
        /// </summary>
        SHOW_LAST_MODIFIED = 3,

        /// <summary>
        /// Template
        /// </summary>
        SHOW_TEMPLATE = 4
    }

    /// <summary>
    /// Values are explicit; UseCached is the default 0.
    /// </summary>
    public enum OpenOption
    {
        UseCached = 0,
        DiscardCached = 1,
        // The names the site's pages open entries with: each reads the entry through the cache.
        None = UseCached, Normal = UseCached, @default = UseCached, Read = UseCached, OpenForRead = UseCached,
        Browse = UseCached, CheckOutOrOpen = UseCached, CheckOutImportImage = UseCached, parentsOnly = UseCached
    }

    /// <summary>
    /// ReturnShortcut is the default 0.
    /// </summary>
    public enum ShortcutOption
    {
        ReturnShortcut = 0,
        FollowShortcut = 1,
        // The names the site's pages open entries with.
        None = ReturnShortcut, NoFollowShortcut = ReturnShortcut, dontResolve = ReturnShortcut,
        Follow = FollowShortcut, Resolve = FollowShortcut, AutoResolve = FollowShortcut, ResolveToTarget = FollowShortcut,
        Target = FollowShortcut, TargetFolder = FollowShortcut, OpenResolvedTarget = FollowShortcut, LinkedEntry = FollowShortcut
    }

    /// <summary>
    /// UserColType values are explicit, starting at 0 for strings.
    /// </summary>
    public enum UserColType
    {
        TypeString = 0,
        TypeDate = 1,
        TypeDateTime = 2
    }

}
