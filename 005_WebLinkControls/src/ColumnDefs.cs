/*
 * Holds two static template tables of column definitions, a basic set and a records set. Each
 * template pairs a SystemColumn with a short code and a string resource key kept in Name. The
 * static constructor copies both tables into AllColumnsUntranslated, whose names stay as keys.
 * GetBasicColumns, GetRecordsColumns and GetAllColumns copy the templates, translate each copy
 * through an Internationalizer and sort the result by translated name, so the shared templates are
 * never altered. getKey maps a SystemColumn to its resource key separately from the tables, and
 * ColumnDef orders itself by Name through IComparable.
 */
using System;
using System.Collections.Generic;
using System.Text;
using Obnevio.RepositoryAccess;

namespace WebLinkControls
{
    public static class ColumnDefs
    {
        /// <summary>
        /// In these templates Name holds a resource key, not display text. A leading true sets
        /// HideInColPicker and a trailing true sets NeedsGetInfo. Codes need not be unique:
        /// CheckedOutByUserName and CheckedOutByDatasourceUserName both use "XK", and VolumeId,
        /// TemplateId and IsLatestLinkGroup have an empty code. These objects are private and every
        /// method that returns columns copies them first.
        /// </summary>
        static readonly List<ColumnDef> m_basicColumns = new List<ColumnDef>()
        {
            new ColumnDef(SystemColumn.Name,"N","STR_NAME"),
            new ColumnDef(true,SystemColumn.ShortcutName,"N","STR_NAME"),
            new ColumnDef(true,SystemColumn.StorageCount, "U", "STR_HITS"),
            new ColumnDef(true,SystemColumn.QKRelevancy,"XR","COLUMN_TYPE_RELEVANCE_RANKING"),
            new ColumnDef(SystemColumn.Identifier,"I", "STR_ID", true),
            new ColumnDef(SystemColumn.EntryType,"Y", "STR_ENTRY_TYPE"),
            new ColumnDef(SystemColumn.PageCount,"P", "STR_PAGE_COUNT"),
            new ColumnDef(true, SystemColumn.OCRCode,"O", "STR_OCRD"),

            new ColumnDef(true,SystemColumn.IsIndexed,"D", "STR_IS_INDEXED", true),
            new ColumnDef(SystemColumn.FileExtension,"X", "STR_EXTENSION"),
            new ColumnDef(SystemColumn.MimeType,"M", "STR_MIMETYPE"),
            new ColumnDef(SystemColumn.ElectronicSize,"Z", "STR_ELEC_SIZE", true),
            new ColumnDef(SystemColumn.CreationTime,"C", "STR_DATE_CREATED", true),
            new ColumnDef(SystemColumn.ModificationTime,"L", "STR_DATE_MODIFIED", true),
            new ColumnDef(SystemColumn.CreatorName,"B", "STR_CREATOR_NAME"),
            new ColumnDef(true,SystemColumn.VolumeName,"V", "STR_VOLUME_NAME"),
            new ColumnDef(SystemColumn.TemplateName,"T", "STR_TEMPLATE_NAME"),
            new ColumnDef(true,SystemColumn.Permissions,"S", "STR_PERMISSIONS"),
            new ColumnDef(SystemColumn.PLockOwnerName,"PN", "STR_PLOCK_OWNER_NAME"),
            new ColumnDef(true, SystemColumn.CheckedOutByUserName, "XK", "STR_CHECKED_OUT_BY_NAME", false),
            new ColumnDef(true, SystemColumn.CheckedOutByDatasourceUserName, "XK", "STR_CHECKED_OUT_BY_NAME", false),
            new ColumnDef(true,SystemColumn.OwnerName,"R", "STR_OWNER_NAME"),
            new ColumnDef(SystemColumn.FullPath, "H", "STR_PATH"),
            new ColumnDef(SystemColumn.DocLink,"K", "STR_DOCLINK"),
            new ColumnDef(SystemColumn.TagCaption,"G", "STR_TAGS"),
            new ColumnDef(SystemColumn.LinkGroupNumber,"E","STR_LINK_GROUP_NUMBER"),
            new ColumnDef(SystemColumn.ModifierName,"XF", "STR_MODIFIER_NAME"),
            new ColumnDef(SystemColumn.TotalDocSize,"XS","STR_TOTAL_DOC_SIZE"),
            new ColumnDef(true,SystemColumn.HasSignatures,"HS","STR_HAS_SIGNATURES"),
            new ColumnDef(true,SystemColumn.DocSignatureCount,"DS","STR_DOC_SIG_COUNT"),
            new ColumnDef(true,SystemColumn.AutoVersionChildren,"AV","STR_AUTOVER_CHILDREN"),
            new ColumnDef(true,SystemColumn.Versioned,"XV","STR_VERSIONED"),
            new ColumnDef(SystemColumn.LatestRevision,"XL","STR_LATEST_REVISION"),
            new ColumnDef(true,SystemColumn.ClassificationLevelName,"XC","STR_CLASSLVL_NAME"),
            new ColumnDef(SystemColumn.ShortcutTargetPath,"Q", "STR_SHORTCUT_TARGET"),
            new ColumnDef(true,SystemColumn.VolumeId,"", "STR_VOLUME_ID"),
            new ColumnDef(SystemColumn.TemplateId,"", "STR_TEMPLATE_ID"),
            new ColumnDef(true,SystemColumn.IsLatestLinkGroup,"", "STR_IS_LATEST_LINK_GROUP"),
            new ColumnDef(true,SystemColumn.LinkType,"LT","STR_LINKTYPE"),
            new ColumnDef(true,SystemColumn.HighestPage,"HP","STR_HIGHESTPAGE"),
            new ColumnDef(SystemColumn.ParentId,"PI","STR_PARENTID"),
            new ColumnDef(true,SystemColumn.PLockOwnerSid,"PS","STR_PLOCK_OWNER_SID"),
            new ColumnDef(true,SystemColumn.Uid,"UU","STR_UUID"),
            new ColumnDef(SystemColumn.RenditionLastModified,"XE","STR_EDOC_LASTMODIFIED"),
            new ColumnDef(SystemColumn.QKResultLockOwnerName,"XW","STR_LOCK_OWNER_NAME")
        };

        /// <summary>
        /// Every records template uses the three-argument constructor, so none sets HideInColPicker
        /// or NeedsGetInfo. Six of them (CategorySubject, Closed, EventDate, CutoffEligibility,
        /// CutoffDate, LocationId) have an empty code.
        /// </summary>
        static readonly List<ColumnDef> m_recordsColumns = new List<ColumnDef>()
        {
            new ColumnDef(SystemColumn.CategorySubject,"","STR_SERIES_CODE"),
            new ColumnDef(SystemColumn.DispositionType,"RD","STR_DISPOSITION_TYPE"),
            new ColumnDef(SystemColumn.LastDispositionAction,"RA","STR_LAST_DISPOSITION_ACTION"),
            new ColumnDef(SystemColumn.DispositionItemFrozen,"RF","STR_FROZEN"),
            new ColumnDef(SystemColumn.Closed,"","STR_CLOSED"),
            new ColumnDef(SystemColumn.EventDate,"","STR_EVENT_DATE"),
            new ColumnDef(SystemColumn.CutoffInstruction,"RT","STR_CUTOFF_INSTRUCTION"),
            new ColumnDef(SystemColumn.CutoffEligibility,"","STR_CUTOFF_ELIGIBILITY"),
            new ColumnDef(SystemColumn.CutoffDate,"","STR_CUTOFF_DATE"),
            new ColumnDef(SystemColumn.LocationId,"","STR_LOCATION_ID"),
            new ColumnDef(SystemColumn.ElectronicLocation,"RL","STR_LOCATION"),
            new ColumnDef(SystemColumn.VitalRecord,"RV","STR_VITAL"),
            new ColumnDef(SystemColumn.ReviewCycle,"RP","STR_REVIEW_CYCLE"),
            new ColumnDef(SystemColumn.LastReviewDate,"RR","STR_LAST_REVIEW_DATE"),
            new ColumnDef(SystemColumn.NextReviewDate,"RN","STR_NEXT_REVIEW_DATE"),
            new ColumnDef(SystemColumn.FilingDate,"RG","STR_FILINGDATE"),
            new ColumnDef(SystemColumn.Cutoff,"RC","STR_CUTOFF"),
            new ColumnDef(SystemColumn.RetentionSchedule,"RS","STR_RETENTION_SCHEDULE")
        };

        /// <summary>
        /// Strings not passed through Internationalizer. 
        /// </summary>
        public static readonly List<ColumnDef> AllColumnsUntranslated = new List<ColumnDef>();

        /// <summary>
        /// Static field initializers run before this body, so both template lists are already
        /// filled when it copies them. AllColumnsUntranslated receives the basic templates followed
        /// by the records templates, in table order, unsorted and with keys as names.
        /// </summary>
        static ColumnDefs()
        {
            // Each entry is a copy rather than a shared reference, so changing an item of
            // AllColumnsUntranslated does not change the templates the Get methods copy from.
            foreach (ColumnDef cd in m_basicColumns)
            { AllColumnsUntranslated.Add(new ColumnDef(cd.HideInColPicker, cd.Type, cd.Code, cd.Name, cd.NeedsGetInfo)); }
            foreach (ColumnDef cd in m_recordsColumns)
            { AllColumnsUntranslated.Add(new ColumnDef(cd.HideInColPicker, cd.Type, cd.Code, cd.Name, cd.NeedsGetInfo)); }
        }

        /// <summary>
        /// Returns the same resource key the tables use for each column; for example, Name and
        /// ShortcutName both give STR_NAME. Any SystemColumn without a case here throws
        /// ArgumentException, so a column added to a table without a matching case makes this
        /// method throw for it.
        /// </summary>
        public static string getKey(SystemColumn type)
        {
            switch (type)
            {
                case SystemColumn.Name:
                    return "STR_NAME";
                case SystemColumn.ShortcutName:
                    return "STR_NAME";
                case SystemColumn.StorageCount:
                    return "STR_HITS";
                case SystemColumn.QKRelevancy:
                    return "COLUMN_TYPE_RELEVANCE_RANKING";
                case SystemColumn.Identifier:
                    return "STR_ID";
                case SystemColumn.EntryType:
                    return "STR_ENTRY_TYPE";
                case SystemColumn.PageCount:
                    return "STR_PAGE_COUNT";
                case SystemColumn.OCRCode:
                    return "STR_OCRD";
                // Flags has a key here but no template, so it never appears in the lists this
                // class returns.
                case SystemColumn.Flags:
                    return "STR_FLAGS";
                case SystemColumn.IsIndexed:
                    return "STR_IS_INDEXED";
                case SystemColumn.FileExtension:
                    return "STR_EXTENSION";
                case SystemColumn.MimeType:
                    return "STR_MIMETYPE";
                case SystemColumn.ElectronicSize:
                    return "STR_ELEC_SIZE";
                case SystemColumn.CreationTime:
                    return "STR_DATE_CREATED";
                case SystemColumn.ModificationTime:
                    return "STR_DATE_MODIFIED";
                case SystemColumn.CreatorName:
                    return "STR_CREATOR_NAME";
                case SystemColumn.VolumeName:
                    return "STR_VOLUME_NAME";
                case SystemColumn.TemplateName:
                    return "STR_TEMPLATE_NAME";
                // TemplateColor, like Flags, has a key but no template in either table.
                case SystemColumn.TemplateColor:
                    return "STR_TEMPLATE_COLOR";
                case SystemColumn.Permissions:
                    return "STR_PERMISSIONS";
                case SystemColumn.PLockOwnerName:
                    return "STR_PLOCK_OWNER_NAME";
                // Both checked-out columns share one key, matching the two "XK" entries in the
                // basic table.
                case SystemColumn.CheckedOutByUserName:
                    return "STR_CHECKED_OUT_BY_NAME";
                case SystemColumn.CheckedOutByDatasourceUserName:
                    return "STR_CHECKED_OUT_BY_NAME";
                case SystemColumn.OwnerName:
                    return "STR_OWNER_NAME";
                case SystemColumn.FullPath:
                    return "STR_PATH";
                case SystemColumn.DocLink:
                    return "STR_DOCLINK";
                case SystemColumn.TagCaption:
                    return "STR_TAGS";
                case SystemColumn.LinkGroupNumber:
                    return "STR_LINK_GROUP_NUMBER";
                case SystemColumn.ModifierName:
                    return "STR_MODIFIER_NAME";
                case SystemColumn.TotalDocSize:
                    return "STR_TOTAL_DOC_SIZE";
                case SystemColumn.HasSignatures:
                    return "STR_HAS_SIGNATURES";
                case SystemColumn.DocSignatureCount:
                    return "STR_DOC_SIG_COUNT";
                case SystemColumn.AutoVersionChildren:
                    return "STR_AUTOVER_CHILDREN";
                case SystemColumn.Versioned:
                    return "STR_VERSIONED";
                case SystemColumn.LatestRevision:
                    return "STR_LATEST_REVISION";
                case SystemColumn.ClassificationLevelName:
                    return "STR_CLASSLVL_NAME";
                case SystemColumn.ShortcutTargetPath:
                    return "STR_SHORTCUT_TARGET";
                case SystemColumn.TemplateId:
                    return "STR_TEMPLATE_ID";
                case SystemColumn.VolumeId:
                    return "STR_VOLUME_ID";
                case SystemColumn.IsLatestLinkGroup:
                    return "STR_IS_LATEST_LINK_GROUP";
                case SystemColumn.LinkType:
                    return "STR_LINKTYPE";
                case SystemColumn.HighestPage:
                    return "STR_HIGHESTPAGE";
                case SystemColumn.ParentId:
                    return "STR_PARENTID";
                case SystemColumn.PLockOwnerSid:
                    return "STR_PLOCK_OWNER_SID";
                case SystemColumn.Uid:
                    return "STR_UUID";
                case SystemColumn.RenditionLastModified:
                    return "STR_EDOC_LASTMODIFIED";
                case SystemColumn.QKResultLockOwnerName:
                    return "STR_LOCK_OWNER_NAME";
                case SystemColumn.ReviewCycle:
                    return "STR_REVIEW_CYCLE";
                case SystemColumn.DispositionType:
                    return "STR_DISPOSITION_TYPE";
                case SystemColumn.LocationId:
                    return "STR_LOCATION_ID";
                case SystemColumn.ElectronicLocation:
                    return "STR_LOCATION";
                case SystemColumn.FilingDate:
                    return "STR_FILINGDATE";
                case SystemColumn.LastReviewDate:
                    return "STR_LAST_REVIEW_DATE";
                case SystemColumn.NextReviewDate:
                    return "STR_NEXT_REVIEW_DATE";
                case SystemColumn.VitalRecord:
                    return "STR_VITAL";
                case SystemColumn.Cutoff:
                    return "STR_CUTOFF";
                case SystemColumn.DispositionItemFrozen:
                    return "STR_FROZEN";
                case SystemColumn.LastDispositionAction:
                    return "STR_LAST_DISPOSITION_ACTION";
                case SystemColumn.RetentionSchedule:
                    return "STR_RETENTION_SCHEDULE";
                case SystemColumn.CutoffInstruction:
                    return "STR_CUTOFF_INSTRUCTION";
                case SystemColumn.Closed:
                    return "STR_CLOSED";
                case SystemColumn.CutoffDate:
                    return "STR_CUTOFF_DATE";
                case SystemColumn.CutoffEligibility:
                    return "STR_CUTOFF_ELIGIBILITY";
                case SystemColumn.EventDate:
                    return "STR_EVENT_DATE";
                case SystemColumn.CategorySubject:
                    return "STR_SERIES_CODE";
                // Reached by any SystemColumn without a case above; the exception carries no
                // message or parameter name.
                default:
                    throw new ArgumentException();
            }
        }

        /// <summary>
        /// Each template is copied before TranslateName so the static template keeps its key for
        /// later calls. Translating the template itself would make the next call look up display
        /// text as if it were a key. A null Internationalizer leaves every Name as its key.
        /// </summary>
        public static List<ColumnDef> GetBasicColumns(Internationalizer strings)
        {
            List<ColumnDef> result = new List<ColumnDef>();
            foreach (ColumnDef cd in m_basicColumns)
            {
                ColumnDef newcd = new ColumnDef(cd.HideInColPicker, cd.Type, cd.Code, cd.Name, cd.NeedsGetInfo);
                newcd.TranslateName(strings);
                result.Add(newcd);
            }
            // Sorting after translation makes the order follow the display text of the current
            // language, not the keys. List.Sort is not stable, so two columns with equal names,
            // such as Name and ShortcutName, may come out in either order.
            result.Sort();
            return result;
        }

        /// <summary>
        /// Follows the same copy, translate and sort steps as GetBasicColumns, over the records
        /// templates only.
        /// </summary>
        public static List<ColumnDef> GetRecordsColumns(Internationalizer strings)
        {
            List<ColumnDef> result = new List<ColumnDef>();
            foreach (ColumnDef cd in m_recordsColumns)
            {
                ColumnDef newcd = new ColumnDef(cd.HideInColPicker, cd.Type, cd.Code, cd.Name, cd.NeedsGetInfo);
                newcd.TranslateName(strings);
                result.Add(newcd);
            }
            result.Sort();
            return result;
        }

        /// <summary>
        /// Both tables go into one list before sorting, so basic and records columns end up
        /// interleaved by translated name rather than grouped by table.
        /// </summary>
        public static List<ColumnDef> GetAllColumns(Internationalizer strings)
        {
            List<ColumnDef> result = new List<ColumnDef>();
            foreach (ColumnDef cd in m_basicColumns)
            {
                ColumnDef newcd = new ColumnDef(cd.HideInColPicker, cd.Type, cd.Code, cd.Name, cd.NeedsGetInfo);
                newcd.TranslateName(strings);
                result.Add(newcd);
            }
            foreach (ColumnDef cd in m_recordsColumns)
            {
                ColumnDef newcd = new ColumnDef(cd.HideInColPicker, cd.Type, cd.Code, cd.Name, cd.NeedsGetInfo);
                newcd.TranslateName(strings);
                result.Add(newcd);
            }
            result.Sort();
            return result;
        }
    }

    /// <summary>
    /// A column definition.
    /// </summary>
    public class ColumnDef : IComparable
    {
        /// <summary>
        /// Whether to restrict usage of the column, so that it is available by default but not in the Add Column dialog,
        /// as we do for most enum columns. 
        /// </summary>
        public bool HideInColPicker;
        
        /// <summary>
        /// The column type.
        /// </summary>
        public SystemColumn Type;

        /// <summary>
        /// The column code.
        /// </summary>
        public string Code;

        /// <summary>
        /// The column name.
        /// </summary>
        public string Name;

        /// <summary>
        /// Whether using this column requires a GetInfoOnEntry call.
        /// </summary>
        public bool NeedsGetInfo;
        /// <summary>
        /// Orders by Name with String.Compare, which is culture-sensitive and treats a null Name as
        /// smaller than any string. Any object that is not a ColumnDef, including null, compares as
        /// -1, so this instance sorts before it.
        /// </summary>
        public int CompareTo(object obj)
        {
            ColumnDef tar = obj as ColumnDef;
            if (tar != null)
            {
                return String.Compare(this.Name, tar.Name);
            }

            return -1;
        }
        /// <summary>
        /// Construct a column definition from column type, code, and display name,
        /// with specified restriction and GetInfo requirement. 
        /// </summary>
        /// <param name="hideInColPicker"></param>
        /// <param name="type"></param>
        /// <param name="code"></param>
        /// <param name="strname"></param>
        /// <param name="needsGetInfo"></param>
        public ColumnDef(bool hideInColPicker ,SystemColumn type, string code, string strname, bool needsGetInfo)
        {
            HideInColPicker = hideInColPicker;
            Type = type;
            Code = code;
            Name = strname;
            NeedsGetInfo = needsGetInfo;
        }

        /// <summary>
        /// Construct a column definition from column type, code, and display name,
        /// with a GetInfo requirement and no restrictions. 
        /// </summary>
        /// <param name="type"></param>
        /// <param name="code"></param>
        /// <param name="strname"></param>
        /// <param name="needsGetInfo"></param>
        public ColumnDef(SystemColumn type, string code, string strname, bool needsGetInfo)
        {
            // HideInColPicker is fixed at false here, while NeedsGetInfo comes from the argument.
            HideInColPicker = false;
            Type = type;
            Code = code;
            Name = strname;
            NeedsGetInfo = needsGetInfo;
        }

        /// <summary>
        /// Construct a column definition from column type, code, and display name,
        /// with specified restriction and no GetInfo requirement.
        /// </summary>
        /// <param name="hideInColPicker"></param>
        /// <param name="type"></param>
        /// <param name="code"></param>
        /// <param name="strname"></param>
        public ColumnDef(bool hideInColPicker, SystemColumn type, string code, string strname)
        {
            HideInColPicker = hideInColPicker;
            Type = type;
            Code = code;
            Name = strname;
            // NeedsGetInfo is fixed at false; only the two constructors with a needsGetInfo
            // parameter can set it.
            NeedsGetInfo = false;
        }

        /// <summary>
        /// Construct a column definition from column type, code, and display name,
        /// with no restrictions and no GetInfo requirement. 
        /// </summary>
        /// <param name="type"></param>
        /// <param name="code"></param>
        /// <param name="strname"></param>
        public ColumnDef(SystemColumn type, string code, string strname)
        {
            HideInColPicker = false;
            Type = type;
            Code = code;
            Name = strname;
            NeedsGetInfo = false;
        }

        /// <summary>
        /// Translate this object's Name property. 
        /// </summary>
        /// <param name="strings"></param>
        public void TranslateName(Internationalizer strings)
        {
            // Without an Internationalizer the key stays in Name, which is what the Get methods
            // return when they are passed null.
            if (strings == null)
                return;
            // Name is replaced by the looked-up text, so a second call would use the translated
            // text as the lookup key; the Get methods translate fresh copies for this reason.
            Name = strings.GetString(Name);
        }
    }
}
