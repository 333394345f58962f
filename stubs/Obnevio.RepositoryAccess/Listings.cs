// Stand-in for the repository server's SDK: entry listings (folder contents, search results, single entries).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using Obnevio.RepositoryAccess.Common;

namespace Obnevio.RepositoryAccess
{
    /// <summary>The columns and sort order of a listing. A column is a SystemColumn or a field name.</summary>
    public class EntryListingBaseSettings
    {
        internal readonly List<object> Columns = new List<object>();
        internal object SortColumn = SystemColumn.Name;
        internal SortDirection SortDirection = SortDirection.Ascending;

        public void AddColumn(SystemColumn column)
        {
            Columns.Add(column);
        }

        public void AddColumn(NativeSystemColumn column)
        {
            Columns.Add(ColumnMap.FromNative(column));
        }

        public void AddColumn(string fieldName)
        {
            Columns.Add(fieldName);
        }

        /// <summary>
        /// The sort columns set, in order: the first orders the listing, each further one breaks its ties. Setting a
        /// column again changes its direction.
        /// </summary>
        internal readonly List<KeyValuePair<object, SortDirection>> Sorts = new List<KeyValuePair<object, SortDirection>>();

        public void SetSortColumn(SystemColumn column, SortDirection direction)
        {
            AddSort(column, direction);
        }

        public void SetSortColumn(string fieldName, SortDirection direction)
        {
            AddSort(fieldName, direction);
        }

        private void AddSort(object column, SortDirection direction)
        {
            int index = Sorts.FindIndex(sort => Equals(sort.Key, column));
            if (index >= 0)
                Sorts[index] = new KeyValuePair<object, SortDirection>(column, direction);
            else
                Sorts.Add(new KeyValuePair<object, SortDirection>(column, direction));
            SortColumn = Sorts[0].Key;
            SortDirection = Sorts[0].Value;
        }

        public bool OmitOldVersions { get; set; }
    }

    public class EntryListingSettings : EntryListingBaseSettings
    {
        public EntryListingSettings()
        {
            IncludeShortcuts = true;
            EntryFilter = EntryTypeFilter.All;
        }

        public EntryTypeFilter EntryFilter { get; set; }
        public bool GroupByEntryType { get; set; }
        public bool IncludeShortcuts { get; set; }
    }

    public class SearchListingSettings : EntryListingBaseSettings
    {
        public SearchListingSettings()
        {
            SortColumn = SystemColumn.RelevanceRanking;
            SortDirection = SortDirection.Descending;
        }
    }

    /// <summary>One row of a listing.</summary>
    public class EntryListingRow
    {
        private readonly EntryListingBase m_listing;
        private readonly int m_row;

        internal EntryListingRow(EntryListingBase listing, int row)
        {
            m_listing = listing;
            m_row = row;
        }

        public int RowNumber { get { return m_row; } }
        public object GetDatum(SystemColumn column) { return m_listing.GetDatum(m_row, column); }
        public object GetDatum(int column) { return m_listing.GetDatum(m_row, column); }
        public object GetDatum(string fieldName) { return m_listing.GetDatum(m_row, fieldName); }
        public string GetDatumAsString(SystemColumn column) { return m_listing.GetDatumAsString(m_row, column); }
        public string GetDatumAsString(int column) { return m_listing.GetDatumAsString(m_row, column); }
        public string GetDatumAsString(string fieldName) { return m_listing.GetDatumAsString(m_row, fieldName); }
    }

    /// <summary>
    /// Rows of entries with their data; row and column numbers are 1-based (a column number is the
    /// position of the column in the settings). Any SystemColumn can be read, added or not.
    /// </summary>
    public abstract class EntryListingBase : IEnumerable<EntryListingRow>, IDisposable
    {
        internal List<EntryRecord> Rows;
        internal readonly EntryListingBaseSettings Settings;
        internal readonly RepositoryStore Store;

        internal EntryListingBase(IEnumerable<EntryRecord> entries, EntryListingBaseSettings settings, Session session, bool sort)
        {
            Session = session;
            Store = session.Store;
            Settings = settings ?? new EntryListingSettings();
            IEnumerable<EntryRecord> rows = entries.Where(e => Store.CanRead(session.User, e));
            if (Settings.OmitOldVersions)
                rows = rows.Where(e => e.VersionGroup == 0 || !Store.Entries.Values.Any(o => o.VersionGroup == e.VersionGroup && o.Version > e.Version));
            Rows = rows.ToList();
            if (sort)
                Rows = Sort(Rows).ToList();
        }

        public Session Session { get; private set; }
        public int RowCount { get { return Rows.Count; } }
        public int ColumnCount { get { return Settings.Columns.Count; } }

        internal virtual IEnumerable<EntryRecord> Sort(List<EntryRecord> rows)
        {
            var comparer = new DatumComparer();
            Func<EntryRecord, object> key = e => Datum(e, Settings.SortColumn);
            IOrderedEnumerable<EntryRecord> ordered;
            EntryListingSettings els = Settings as EntryListingSettings;
            if (els != null && els.GroupByEntryType)
                ordered = rows.OrderBy(e => e.IsFolder ? 0 : 1);
            else
                ordered = rows.OrderBy(e => 0);
            ordered = Settings.SortDirection == SortDirection.Descending ? ordered.ThenByDescending(key, comparer) : ordered.ThenBy(key, comparer);
            foreach (KeyValuePair<object, SortDirection> tie in Settings.Sorts.Skip(1))
                ordered = tie.Value == SortDirection.Descending ? ordered.ThenByDescending(e => Datum(e, tie.Key), comparer) : ordered.ThenBy(e => Datum(e, tie.Key), comparer);
            return ordered.ThenBy(e => e.Name, StringComparer.OrdinalIgnoreCase).ThenBy(e => e.Id);
        }

        internal EntryRecord Row(int row)
        {
            if (row < 1 || row > Rows.Count)
                throw new ArgumentOutOfRangeException("row", "Row " + row + " is outside the listing (1.." + Rows.Count + ").");
            return Rows[row - 1];
        }

        public object GetDatum(int row, SystemColumn column)
        {
            return Datum(Row(row), column);
        }

        public object GetDatum(int row, int column)
        {
            if (column < 1 || column > Settings.Columns.Count)
                throw new ArgumentOutOfRangeException("column", "Column " + column + " is outside the listing.");
            return Datum(Row(row), Settings.Columns[column - 1]);
        }

        public object GetDatum(int row, string fieldName)
        {
            return Datum(Row(row), fieldName);
        }

        public string GetDatumAsString(int row, SystemColumn column)
        {
            return AsString(GetDatum(row, column));
        }

        public string GetDatumAsString(int row, NativeSystemColumn column)
        {
            return AsString(GetDatum(row, ColumnMap.FromNative(column)));
        }

        public object GetDatum(int row, NativeSystemColumn column)
        {
            return GetDatum(row, ColumnMap.FromNative(column));
        }

        public string GetDatumAsString(int row, int column)
        {
            return AsString(GetDatum(row, column));
        }

        public string GetDatumAsString(int row, string fieldName)
        {
            return AsString(GetDatum(row, fieldName));
        }

        public bool IsColumnPresent(SystemColumn column)
        {
            if (column == SystemColumn.SC_PAGE_HIT_COUNT || column == SystemColumn.RelevanceRanking)
                return this is SearchResultListing;
            return Settings.Columns.Any(c => c is SystemColumn && ColumnMap.Canonical((SystemColumn)c) == ColumnMap.Canonical(column));
        }

        /// <summary>The number of values the field has in the row.</summary>
        public int GetValueCount(int row, string fieldName)
        {
            List<object> values;
            return Row(row).FieldValues.TryGetValue(fieldName, out values) ? values.Count : 0;
        }

        /// <summary>The next row at or after start whose name is the given name; 0 when there is none.</summary>
        public int GetRowNumberForName(string name, int start)
        {
            for (int i = Math.Max(1, start); i <= Rows.Count; i++)
                if (string.Equals(Rows[i - 1].Name, name, StringComparison.OrdinalIgnoreCase))
                    return i;
            return 0;
        }

        /// <summary>Count rows starting at the 1-based row start.</summary>
        public EntryListingRow[] GetRowsData(int start, int count)
        {
            var result = new List<EntryListingRow>();
            for (int i = Math.Max(1, start); i <= Rows.Count && result.Count < count; i++)
                result.Add(new EntryListingRow(this, i));
            return result.ToArray();
        }

        public IEnumerator<EntryListingRow> GetEnumerator()
        {
            for (int i = 1; i <= Rows.Count; i++)
                yield return new EntryListingRow(this, i);
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }

        public virtual void Dispose()
        {
        }

        internal static string AsString(object value)
        {
            if (value == null || value is DBNull)
                return "";
            if (value is DateTime)
                return ((DateTime)value).ToString(CultureInfo.CurrentCulture);
            if (value is object[])
                return string.Join("; ", ((object[])value).Select(AsString));
            return Convert.ToString(value, CultureInfo.CurrentCulture);
        }

        internal object Datum(EntryRecord e, object column)
        {
            if (column is SystemColumn)
                return Datum(e, (SystemColumn)column);
            List<object> values;
            if (!e.FieldValues.TryGetValue((string)column, out values) || values.Count == 0)
                return null;
            return values.Count == 1 ? values[0] : values.ToArray();
        }

        /// <summary>Hit data of a search row (search listings override it).</summary>
        internal virtual object SearchDatum(EntryRecord e, SystemColumn column)
        {
            return null;
        }

        internal object Datum(EntryRecord e, SystemColumn column)
        {
            EntryRecord target = e.Type == EntryType.Shortcut ? Store.Entry(e.TargetId) : null;
            EntryRecord content = target ?? e;
            switch (ColumnMap.Canonical(column))
            {
                case SystemColumn.Id: return e.Id;
                case SystemColumn.Name: return e.Name;
                case SystemColumn.EntryType: return (int)e.Type;
                case SystemColumn.ElementTypeAsString: return e.Type.ToString();
                case SystemColumn.EntryFlags: return (int)Flags(e);
                case SystemColumn.Path: return Store.PathOf(e);
                case SystemColumn.DirectoryPath: return Store.PathOf(Store.Entry(e.ParentId)) ?? "\\";
                case SystemColumn.ParentId: return e.ParentId;
                case SystemColumn.CreationTime: return e.Created.ToLocalTime();
                case SystemColumn.LastModifiedTime: return e.Modified.ToLocalTime();
                case SystemColumn.Creator: return e.Creator;
                case SystemColumn.ModifierName: return e.Creator;
                case SystemColumn.TemplateName: return content.TemplateName ?? "";
                case SystemColumn.TemplateId:
                    TemplateRecord t = Store.TemplateByName(content.TemplateName);
                    return t == null ? null : (object)t.Id;
                case SystemColumn.TemplateColor:
                    TemplateRecord tc = Store.TemplateByName(content.TemplateName);
                    return tc == null || string.IsNullOrEmpty(tc.Color) ? null : (object)LfColor.Parse(tc.Color);
                case SystemColumn.PageCount: return content.Type == EntryType.Document ? (object)content.Pages.Count : null;
                case SystemColumn.Extension: return content.HasEdoc ? content.Extension : "";
                case SystemColumn.MimeType: return content.HasEdoc ? content.MimeType : "";
                case SystemColumn.ElectronicDocumentSize: return EdocSize(content);
                case SystemColumn.DocumentSize:
                    return EdocSize(content) + content.Pages.Sum(p => FileSize(p.ImageFile) + FileSize(p.TextFile));
                case SystemColumn.HasEdoc: return content.HasEdoc;
                case SystemColumn.VolumeName: return content.Type == EntryType.Document ? content.VolumeName : "";
                case SystemColumn.VolumeId:
                    VolumeRecord v = Store.Volumes.FirstOrDefault(x => string.Equals(x.Name, content.VolumeName, StringComparison.OrdinalIgnoreCase));
                    return v == null ? 0 : v.Id;
                case SystemColumn.TagNames:
                    return string.Join(", ", e.Tags.Select(t2 => Store.Tags.FirstOrDefault(x => x.Id == t2.Key)).Where(x => x != null).Select(x => x.Name));
                case SystemColumn.LinkTo: return target != null ? (object)target.Id : null;
                case SystemColumn.LinkType: return (int)content.Type;
                case SystemColumn.CheckOutStatus: return 0;
                case SystemColumn.CheckedOutByUserName: return "";
                case SystemColumn.EntryRights: return (int)Store.RightsOf(Session.User, e);
                case SystemColumn.IsIndexed: return false;
                case SystemColumn.CURRENTVERSIONNUM: return content.VersionGroup == 0 ? 0 : content.Version;
                case SystemColumn.LinkGroupNumber: return content.VersionGroup;
                case SystemColumn.IsLatestLinkGroup:
                    return content.VersionGroup == 0 || !Store.Entries.Values.Any(o => o.VersionGroup == content.VersionGroup && o.Version > content.Version);
                case SystemColumn.RelevanceRanking:
                case SystemColumn.SC_PAGE_HIT_COUNT:
                    return SearchDatum(e, ColumnMap.Canonical(column)) ?? 0;
                default: return null;
            }
        }

        internal EntryFlags Flags(EntryRecord e)
        {
            EntryFlags flags = 0;
            if (e.IsFolder)
                flags |= EntryFlags.IsFolder;
            if (e.Type == EntryType.Shortcut)
                flags |= EntryFlags.IsShortcut;
            EntryRecord content = e.Type == EntryType.Shortcut ? Store.Entry(e.TargetId) : e;
            if (content != null && content.HasEdoc)
                flags |= EntryFlags.Edoc;
            return flags;
        }

        private long EdocSize(EntryRecord e)
        {
            return e.HasEdoc ? FileSize(e.EdocFile) : 0L;
        }

        private long FileSize(string relative)
        {
            string path = Store.FullPath(relative);
            return path != null && File.Exists(path) ? new FileInfo(path).Length : 0L;
        }

        /// <summary>Orders data: nulls first, numbers and dates by value, text by the current culture ignoring case.</summary>
        private class DatumComparer : IComparer<object>
        {
            public int Compare(object x, object y)
            {
                if (x is object[]) x = ((object[])x).FirstOrDefault();
                if (y is object[]) y = ((object[])y).FirstOrDefault();
                if (x == null || y == null)
                    return (x == null ? 0 : 1) - (y == null ? 0 : 1);
                if (x is string || y is string)
                    return string.Compare(Convert.ToString(x, CultureInfo.CurrentCulture), Convert.ToString(y, CultureInfo.CurrentCulture), StringComparison.CurrentCultureIgnoreCase);
                if (x.GetType() == y.GetType() && x is IComparable)
                    return ((IComparable)x).CompareTo(y);
                try
                {
                    return Convert.ToDecimal(x, CultureInfo.InvariantCulture).CompareTo(Convert.ToDecimal(y, CultureInfo.InvariantCulture));
                }
                catch (Exception)
                {
                    return string.Compare(x.ToString(), y.ToString(), StringComparison.CurrentCultureIgnoreCase);
                }
            }
        }
    }

    /// <summary>The entries of a folder the user may read.</summary>
    public class FolderListing : EntryListingBase
    {
        internal FolderListing(FolderInfo folder, EntryListingSettings settings)
            : base(Children(folder, settings ?? new EntryListingSettings()), settings ?? new EntryListingSettings(), folder.Session, true)
        {
            Folder = folder;
        }

        public FolderInfo Folder { get; private set; }

        private static IEnumerable<EntryRecord> Children(FolderInfo folder, EntryListingSettings settings)
        {
            IEnumerable<EntryRecord> children = folder.Record.Children;
            if (settings.EntryFilter == EntryTypeFilter.Folders)
                children = children.Where(e => e.IsFolder);
            else if (settings.EntryFilter == EntryTypeFilter.DocumentAndShortcut)
                children = children.Where(e => !e.IsFolder);
            if (!settings.IncludeShortcuts)
                children = children.Where(e => e.Type != EntryType.Shortcut);
            return children;
        }
    }

    /// <summary>A listing of given entries, in the order given.</summary>
    public class SingleEntryListing : EntryListingBase
    {
        public SingleEntryListing(int entryId, EntryListingSettings settings, Session session)
            : this(new[] { entryId }, settings, session)
        {
        }

        public SingleEntryListing(int[] entryIds, EntryListingSettings settings, Session session)
            : base(Entries(entryIds, session), settings, session, false)
        {
        }

        private static IEnumerable<EntryRecord> Entries(int[] ids, Session session)
        {
            foreach (int id in ids)
            {
                EntryRecord e = session.Store.Entry(id);
                if (e == null)
                    throw new ObjectNotFoundException("Entry " + id + " was not found.");
                if (!session.Store.CanRead(session.User, e))
                    throw new ObnevioRepositoryException(ErrorCodes.AccessDenied, "Access denied to entry " + id + ".");
                yield return e;
            }
        }
    }

    /// <summary>The entries a search found, sorted by the settings (relevance first by default).</summary>
    public class SearchResultListing : EntryListingBase
    {
        private readonly Search m_search;

        internal SearchResultListing(Search search, IEnumerable<EntryRecord> entries, SearchListingSettings settings)
            : base(entries, settings ?? new SearchListingSettings(), search.Session, false)
        {
            m_search = search;
            Rows = Sort(Rows).ToList();
        }

        public Search Search { get { return m_search; } }

        internal override object SearchDatum(EntryRecord e, SystemColumn column)
        {
            return m_search.HitCount(e.Id);
        }
    }
}
