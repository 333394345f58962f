// Stand-in for the repository server's SDK: enumerations used by the callers.
using System;

namespace Obnevio.RepositoryAccess
{
    /// <summary>
    /// Columns of an entry listing. Names the callers take for one column share its number (the browser rows skip the
    /// leading Id column as number 38; ColumnDefs.getKey knows one name of each); other names that mean the same datum
    /// are mapped onto one in ColumnMap. Where names share a number, the order of their lines decides the one ToString
    /// gives under Mono (the callers compare such names as text: CreationDate, EntryType, Id ...).
    /// </summary>
    public enum SystemColumn
    {
        Id = 38,
        ID = Id,
        EntryId = 3,
        Entryid = 4,
        Identifier = Id,
        Uid = 6,
        EntryDocumentId = 7,
        Name = 8,
        NAME = 9,
        CdEntryName = 10,
        EntryName = Name,
        DisplayName = 12,
        SC_NAME = 13,
        ShortcutName = 14,
        EntryType = 15,
        Type = EntryType,
        SC_TYPE = EntryType,
        ElementType = 18,
        ElementTypeAsString = 19,
        EntryFlags = 20,
        ENTRYFLAGS = 21,
        Flags = 22,
        FullPath = 23,
        PATH = 24,
        Path = FullPath,
        DirectoryPath = 26,
        ParentId = 27,
        ParentEntryId = ParentId,
        CreationDate = 29,
        CreateDate = CreationTime,
        CreatedOn = 31,
        CreationTime = CreationDate,
        EntryCreationDate = 33,
        EntryCreationTime = 34,
        FilingDate = 35,
        LastModifiedTime = 36,
        LastModified = ModificationTime,
        ModificationTime = 1,
        Modified = 39,
        EntryModificationDate = 40,
        SC_MODIFIED = 41,
        RenditionLastModified = 42,
        CreatorAcctNm = 43,
        CreatedBy = 44,
        Creator = CreatorAcctNm,
        CreatorName = Creator,
        EntryCreator = 47,
        OwnerName = 48,
        ModifierName = 49,
        LastModifiedAcctNm = ModifierName,
        TemplateName = 51,
        TemplateId = 52,
        TemplateIdValue = 53,
        SC_TEMPLATE_DEF_ID = 54,
        TemplateColor = 55,
        SC_TEMPLATE_DEF_COLOR = 56,
        EntryTemplateIconId = 57,
        PageCount = 58,
        HighestPage = 59,
        Extension = FileExtension,
        CdFileExtension = 61,
        FileExtension = 62,
        EdocName = 63,
        ElectronicDocumentType = 64,
        MimeType = 65,
        ElectronicDocumentSize = 66,
        EdocSize = 67,
        ElectronicSize = 68,
        DocumentFileSize = 69,
        Size = 70,
        DocumentSize = Size,
        DocPhysSize = 72,
        DocCurrVersSize = 73,
        TotalDocSize = DocumentSize,
        SC_DISK_SPACE_USED = 75,
        HasEdoc = 76,
        ElectronicDocument = 77,
        DocInVolume = 78,
        EntryVolume = 79,
        VolumeName = DocInVolume,
        VolumeId = 81,
        TagNames = 82,
        TagCaption = 83,
        LinkTo = ShortcutTargetPath,
        Linkentryid = 85,
        SHORTCUT_ID = 86,
        SC_LINK_TARGET = 87,
        LinkId = 88,
        ShortcutTargetPath = 89,
        RelevanceRanking = 90,
        QKRelevancy = RelevanceRanking,
        SC_PAGE_HIT_COUNT = 92,
        CheckOutStatus = 93,
        CheckedOut = 94,
        Locked = 95,
        CheckedOutByUserName = 96,
        CheckedOutByDatasourceUserName = 97,
        PLockOwnerName = 98,
        QKResultLockOwnerName = 99,
        EntryRights = 100,
        Permissions = 101,
        IsIndexed = 102,
        CURRENTVERSIONNUM = 103,
        LatestRevision = 104,
        Versioned = 105,
        Accessed = 106,
        AutoVersionChildren = 107,
        CategorySubject = 108,
        ClassificationLevelName = 109,
        Closed = 110,
        Comments = 111,
        Cutoff = 112,
        CutoffDate = 113,
        CutoffEligibility = 114,
        CutoffInstruction = 115,
        Deleted = 116,
        Disposition = 117,
        IsInHold = 118,
        DispositionType = 119,
        DispositionVolumeId = 120,
        DocLink = 121,
        DocSignatureCount = 122,
        DocWillBeVersioned = 123,
        EdocMetadata = 124,
        ElectronicLocation = 125,
        EventDate = 126,
        HasAuditTrail = 127,
        HasSignatures = 128,
        DispositionItemFrozen = IsInHold,
        IsLatestLinkGroup = 130,
        LastDispositionAction = 131,
        LastReviewDate = 132,
        LinkGroupNumber = 133,
        LinkType = 134,
        LocationId = 135,
        NextReviewDate = 136,
        Normalized = 137,
        OCRCode = 138,
        OrderOfFetch = 139,
        PLockOwnerSid = 140,
        RetentionEndDate = 141,
        ScheduleName = 142,
        ReviewCycle = 143,
        SecurityTemplateId = 144,
        SecurityTemplateName = 145,
        ShouldAuditAuditTrail = 146,
        ShouldAuditCreation = 147,
        ShouldAuditDelete = 148,
        ShouldAuditDestruction = 149,
        ShouldAuditDoNotModifyFlag = 150,
        ShouldAuditExport = 151,
        ShouldAuditModification = 152,
        ShouldAuditRedaction = 153,
        ShouldAuditView = 154,
        ShouldAuditWatermark = 155,
        StorageCount = 156,
        VitalRecord = 157,
        DestroyDate = 158,
        FolderLinkCount = 159,
        HoldCount = 160,
        IsDeclaredRecord = 161,
        RetentionStatus = 162,
        RetentionSchedule = ScheduleName,
        SignatureStatus = 164,
        Stage = 165,
        StartDate = 166,
        TimeToExpire = 167,
        TimeToReview = 168,
        TimeToTransfer = 169,
        TransferStatus = 170
    }

    internal static class ColumnMap
    {
        /// <summary>The system column a native column id stands for.</summary>
        internal static SystemColumn FromNative(NativeSystemColumn column)
        {
            return column == NativeSystemColumn.SC_EDOC_EXT ? SystemColumn.Extension : SystemColumn.OCRCode;
        }

        /// <summary>The column whose datum a column name stands for.</summary>
        internal static SystemColumn Canonical(SystemColumn column)
        {
            switch (column)
            {
                case SystemColumn.EntryId:
                case SystemColumn.Entryid:
                case SystemColumn.Uid:
                case SystemColumn.EntryDocumentId:
                    return SystemColumn.Id;
                case SystemColumn.NAME:
                case SystemColumn.CdEntryName:
                case SystemColumn.DisplayName:
                case SystemColumn.SC_NAME:
                case SystemColumn.ShortcutName:
                    return SystemColumn.Name;
                case SystemColumn.ElementType:
                    return SystemColumn.EntryType;
                case SystemColumn.ENTRYFLAGS:
                case SystemColumn.Flags:
                    return SystemColumn.EntryFlags;
                case SystemColumn.PATH:
                    return SystemColumn.Path;
                case SystemColumn.CreatedOn:
                case SystemColumn.EntryCreationDate:
                case SystemColumn.EntryCreationTime:
                case SystemColumn.FilingDate:
                    return SystemColumn.CreationTime;
                case SystemColumn.ModificationTime:
                case SystemColumn.Modified:
                case SystemColumn.EntryModificationDate:
                case SystemColumn.SC_MODIFIED:
                case SystemColumn.RenditionLastModified:
                    return SystemColumn.LastModifiedTime;
                case SystemColumn.CreatedBy:
                case SystemColumn.EntryCreator:
                case SystemColumn.OwnerName:
                    return SystemColumn.Creator;
                case SystemColumn.TemplateIdValue:
                case SystemColumn.SC_TEMPLATE_DEF_ID:
                    return SystemColumn.TemplateId;
                case SystemColumn.SC_TEMPLATE_DEF_COLOR:
                case SystemColumn.EntryTemplateIconId:
                    return SystemColumn.TemplateColor;
                case SystemColumn.HighestPage:
                    return SystemColumn.PageCount;
                case SystemColumn.CdFileExtension:
                case SystemColumn.EdocName:
                case SystemColumn.ElectronicDocumentType:
                    return SystemColumn.Extension;
                case SystemColumn.EdocSize:
                case SystemColumn.ElectronicSize:
                case SystemColumn.DocumentFileSize:
                    return SystemColumn.ElectronicDocumentSize;
                case SystemColumn.DocPhysSize:
                case SystemColumn.DocCurrVersSize:
                case SystemColumn.SC_DISK_SPACE_USED:
                    return SystemColumn.DocumentSize;
                case SystemColumn.ElectronicDocument:
                    return SystemColumn.HasEdoc;
                case SystemColumn.EntryVolume:
                    return SystemColumn.VolumeName;
                case SystemColumn.TagCaption:
                    return SystemColumn.TagNames;
                case SystemColumn.Linkentryid:
                case SystemColumn.SHORTCUT_ID:
                case SystemColumn.SC_LINK_TARGET:
                case SystemColumn.LinkId:
                    return SystemColumn.LinkTo;
                case SystemColumn.CheckedOut:
                case SystemColumn.Locked:
                    return SystemColumn.CheckOutStatus;
                case SystemColumn.CheckedOutByDatasourceUserName:
                case SystemColumn.PLockOwnerName:
                case SystemColumn.QKResultLockOwnerName:
                    return SystemColumn.CheckedOutByUserName;
                case SystemColumn.Permissions:
                    return SystemColumn.EntryRights;
                case SystemColumn.LatestRevision:
                case SystemColumn.Versioned:
                    return SystemColumn.CURRENTVERSIONNUM;
                default:
                    return column;
            }
        }
    }

    public enum RecycleBinColumn
    {
        NameOfDeletedEntryy = 1, TypeOfDeletedEntry, DescriptionOfDeletedEntry, DateDeleted, DeleteUser, DeletedFromVolume,
        SizeOfDeletedEntry, VolumeDeletedFromOnLocalDb, Comment
    }

    public enum NativeSystemColumn { SC_EDOC_EXT = 1001, SC_EDOC_OCR_STATE = 1000 }

    /// <summary>Kinds of entries; the callers test Document as -2 and Shortcut as -1. The root folder is a Folder here (no
    /// entry is a RootFolder). One name each: the callers show the name (Enum.GetName).</summary>
    public enum EntryType
    {
        Folder = 0, Document = -2, Shortcut = -1, RecordSeries = -3, RootFolder = 1
    }

    [Flags]
    public enum EntryFlags
    {
        IsIndexed = 0x0001, Edoc = 0x0010, ElectronicDocument = Edoc, IsRecordFolder = 0x0040, IsRecordSeries = 0x0080,
        IsFolder = 0x0100, IsShortcut = 0x0200, IsAlias = 0x0400, IsVirtual = 0x0800
    }

    [Flags]
    public enum ListingFlags { IsElectronicDocument = EntryFlags.Edoc, IsFolder = EntryFlags.IsFolder }

    public enum EntryTypeFilter { All = 0, Folders = 1, DocumentAndShortcut = 2 }

    public enum SortDirection { Ascending = 0, Descending = 1, sdAscending = Ascending, sdDescending = Descending }

    public enum EntryDepth { ImmediateChildren = 0, AllEntries = 1 }

    public enum VersionStatisticsFlag { None = 0 }

    [Flags]
    public enum EntryRights
    {
        None = 0, Browse = 0x1, Read = 0x2, ReadEntryOrFieldValues = 0x4, ViewAnnotations = 0x8, EdocExport = 0x10,
        Write = 0x20, Delete = 0x40, All = 0x7F
    }

    [Flags]
    public enum FeatureRights
    {
        None = 0, BrowseRepository = 0x1, Search = 0x2, SearchRepository = Search, PerformSearches = Search, PermitQuickSearch = 0x4,
        Export = 0x8, ExportDocument = Export, ExportDocuments = Export, MayExport = Export, EdocExport = 0x10,
        PrintDocument = 0x20, PrintDocuments = PrintDocument, MayPrint = PrintDocument, ListEntryProperties = 0x40,
        PermitView_Dates = 0x80, EdmUserCanBypassVolumePropertyHiddenField = 0x100, All = 0x1FF
    }

    [Flags]
    public enum Privileges { None = 0, UserManagement = 0x1, All = 0x1 }

    [Flags]
    public enum VolumeRights
    {
        None = 0, Read = 0x1, VolumeRead = Read, Volume_ReadRight = Read, PrivilegeRead = Read, Retrieveable = Read,
        ReadContent = 0x2, VolumeRightViewVolume = 0x4, SetPageImage = 0x8, All = 0xF
    }

    [Flags]
    public enum FieldRights { None = 0, Read = 0x1, Create = 0x2, Edit = 0x4, Modify = Edit, ModifyOnNew = 0x8, All = 0xF }

    public enum FieldType { String = 0, Number = 1, Date = 2, DateTime = 3, DateAndTime = DateTime, Time = 4, List = 5, Integer = 6, ShortInteger = 7, LongInteger = 8, FIELD_DATESTAMP = Date }

    public enum FieldFormat
    {
        None = 0, General, IntNumber, IntNumberLeadingZeros, TwoDecimalsNumber, TwoDecimalsNumberLeadingZeros, FourDecimalsNumber,
        FourDecimalsNumberLeadingZeros, Percent, Scientific, Currency, ShortDate, LongDate, ShortDateTime, LongDateTime, ShortTime,
        LongTime, Custom, Double, Long
    }

    public enum LocaleFormat
    {
        General = 0, IntNumber, IntNumberLeadingZeros, TwoDecimalsNumber, TwoDecimalsNumberLeadingZeros, FourDecimalsNumber,
        FourDecimalsNumberLeadingZeros, Percent, Scientific, Currency, ShortDate, LongDate, ShortDateTime, LongDateTime, ShortTime,
        LongTime, Custom, Double, Decimal, LongInteger
    }

    public enum AnnotationType
    {
        Note = 0, StickyNote = Note, Highlight = 1, HighlightReason = 2, Redaction = 3, Underline = 4, Strikeout = 5, TextBox = 6,
        Callout = 7, Attachment = 8, AttachmentAnnotation = Attachment
    }

    public enum HitType { DocumentText = 0, PageData = DocumentText, Field = 1, Comment = 2, Barcode = 3, Name = 4, Edoc = 5 }

    public enum PageRotation { None = 0, Ninety = 1, Deg90Clockwise = Ninety, OneEighty = 2, TwoSeventy = 3, Deg90CounterClockwise = TwoSeventy }

    public enum FuzzyType { None = 0, FuzzyLetters = 1, FuzzyPercent = 2, Ranked = 3 }

    public enum TrusteeType { User = 0, eObnevioUser = User, Group = 1, eObnevioGroup = Group, eWindowsUser = 2, eLdapUser = 3, eLfdsUser = 4 }

    public enum SearchLocationIndex { CurrentFolder = 0, EntireRepository = 1 }

    public enum WatermarkPosition { TopLeft = 0, TopCenter, TopRight, MiddleLeft, Center, MiddleRight, BottomLeft, BottomCenter, BottomRight }

    public enum FormatType { None = 0, OptimizationInterval = 1 }

    public enum LfRaError { SEC_OP_ACCESS_DENIED = 9013 }

    public enum PagePart { OriginalData = 0, Image = 1, Text = 2, Locations = 3 }

    public enum LocationDataFormat { NoLocation = 0, WithLocation = 1 }

    [Flags]
    public enum AuditClasses
    {
        None = 0, ActivityXlogEvents = 0x1, AuditReasonSelection = 0x2, ThirdPartyAccess = 0x4, UserBoundEvent = 0x8, UserEdocExported = 0x10,
        All = 0x1F
    }
}

namespace Obnevio.RepositoryAccess.Audit
{
    public enum AuditEventType
    {
        AccessDocContent = 1, Export = 2, ExportDocument = Export, ExportedDocument = Export, DocumentPagesExport = 3,
        ExportDocumentImage = DocumentPagesExport, EdocExported = 4, DocumentPagesPrint = 5, PrintedDocuments = DocumentPagesPrint,
        PrintedDocument = DocumentPagesPrint
    }
}
