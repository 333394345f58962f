// Stand-in for the repository server's SDK: folders, documents, shortcuts, tags, links, versions and volumes.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace Obnevio.RepositoryAccess
{
    /// <summary>Base of the objects read through a session.</summary>
    public abstract class ObnevioObject : IDisposable
    {
        protected ObnevioObject(Session session)
        {
            Session = session;
        }

        public Session Session { get; private set; }
        public bool IsConnected { get { return Session != null && Session.IsConnected; } }

        public virtual void Dispose()
        {
        }
    }

    /// <summary>Reads a list of objects: Read() moves to the next, Item is the current one; also enumerable.</summary>
    public class ObnevioObjectReader<T> : IEnumerable<T>, IDisposable
    {
        private readonly List<T> m_items;
        private int m_index = -1;

        internal ObnevioObjectReader(IEnumerable<T> items)
        {
            m_items = items.ToList();
        }

        public T Item { get { return m_index >= 0 && m_index < m_items.Count ? m_items[m_index] : default(T); } }
        public int Count { get { return m_items.Count; } }

        public bool Read()
        {
            m_index++;
            return m_index < m_items.Count;
        }

        public void Close()
        {
        }

        public void Dispose()
        {
        }

        public IEnumerator<T> GetEnumerator() { return m_items.GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return m_items.GetEnumerator(); }
    }

    /// <summary>Any entry of the repository: folder, document or shortcut.</summary>
    public class EntryInfo : ObnevioObject
    {
        internal readonly EntryRecord Record;
        internal readonly RepositoryStore Store;

        internal EntryInfo(EntryRecord record, Session session) : base(session)
        {
            Record = record;
            Store = session.Store;
        }

        /// <summary>The info object of the entry's kind, after the user's read right is checked.</summary>
        internal static EntryInfo Create(int id, Session session)
        {
            RepositoryStore store = session.Store;
            EntryRecord record = store.Entry(id);
            if (record == null)
                throw new ObjectNotFoundException("Entry " + id + " was not found.");
            if (!store.CanRead(session.User, record))
                throw new ObnevioRepositoryException(ErrorCodes.AccessDenied, "Access denied to entry " + id + ".");
            switch (record.Type)
            {
                case EntryType.Document: return new DocumentInfo(record, session);
                case EntryType.Shortcut: return new ShortcutInfo(record, session);
                default: return new FolderInfo(record, session);
            }
        }

        public int Id { get { return Record.Id; } }
        public string Name { get { return Record.Name; } }
        public EntryType EntryType { get { return Record.Type; } }
        public int ParentId { get { return Record.ParentId; } }
        public string Path { get { return Store.PathOf(Record); } }
        public string TemplateName { get { return Record.TemplateName; } }
        public string VolumeName { get { return Record.VolumeName; } }
        public string Creator { get { return Record.Creator; } }
        public string Owner { get { return Record.Creator; } }
        public DateTime CreationTime { get { return Record.Created.ToLocalTime(); } }
        public DateTime LastModifiedTime { get { return Record.Modified.ToLocalTime(); } }
        public bool IsLocked { get { return false; } }
        public string ETag { get { return Record.Id + "-" + Record.Modified.Ticks; } }

        public EntryRights GetEffectiveRights()
        {
            return Store.RightsOf(Session.User, Record);
        }

        public FieldValueCollection GetFieldValues()
        {
            return new FieldValueCollection(Record, Session);
        }

        /// <summary>The field's value: the value itself, an array for several values, null when not set.</summary>
        public object GetFieldValue(string fieldName)
        {
            return GetFieldValues()[fieldName];
        }

        public EntryTagCollection GetAssignedTags()
        {
            return new EntryTagCollection(Record.Tags.Select(t => new EntryTag(t.Key, t.Value, Store)));
        }

        public EntryLinkCollection GetEntryLinks()
        {
            return GetEntryLinks(true);
        }

        /// <summary>The links that have this entry as source or target (the callers read both sides either way;
        /// this store keeps no cache, so there is nothing to reload).</summary>
        public EntryLinkCollection GetEntryLinks(bool reload)
        {
            return new EntryLinkCollection(Store.Links
                .Where(l => l.SourceId == Id || l.TargetId == Id)
                .Select(l => new EntryLinkInfo(l, Store)));
        }

        public FolderInfo GetParentFolder()
        {
            EntryRecord parent = Store.Entry(Record.ParentId);
            if (parent == null || parent.Id == Record.Id)
                return null;
            return new FolderInfo(parent, Session);
        }
    }

    public class FolderInfo : EntryInfo
    {
        internal FolderInfo(EntryRecord record, Session session) : base(record, session) { }

        public string FilterExpression { get { return null; } }
        public bool IsIndexed { get { return false; } }
        public bool IsRecordFolder { get { return false; } }

        public FolderListing OpenFolderListing(EntryListingSettings settings)
        {
            return new FolderListing(this, settings);
        }

        /// <summary>The listing; rowsToPrefetch only tunes reading from a remote server.</summary>
        public FolderListing OpenFolderListing(EntryListingSettings settings, int rowsToPrefetch)
        {
            return new FolderListing(this, settings);
        }

        public FolderStatistics GetStatistics(EntryDepth depth)
        {
            var stats = new FolderStatistics();
            Count(Record, depth == EntryDepth.AllEntries, stats);
            return stats;
        }

        private void Count(EntryRecord folder, bool deep, FolderStatistics stats)
        {
            foreach (EntryRecord child in folder.Children.Where(c => Store.CanRead(Session.User, c)))
            {
                if (child.Type == EntryType.Document)
                    stats.DocumentCount++;
                else if (child.Type == EntryType.Shortcut)
                    stats.ShortcutCount++;
                else
                {
                    stats.FolderCount++;
                    if (deep)
                        Count(child, true, stats);
                }
            }
        }
    }

    public class FolderStatistics
    {
        public int DocumentCount { get; internal set; }
        public int ShortcutCount { get; internal set; }
        public int FolderCount { get; internal set; }
    }

    public class ShortcutInfo : EntryInfo
    {
        internal ShortcutInfo(EntryRecord record, Session session) : base(record, session) { }

        public int TargetId { get { return Record.TargetId; } }

        public EntryType TargetType
        {
            get
            {
                EntryRecord target = Store.Entry(Record.TargetId);
                return target == null ? EntryType.Document : target.Type;
            }
        }
    }

    public class DocumentStatistics
    {
        public int PageCount { get; internal set; }
        public int ImagePageCount { get; internal set; }
        public int TextPageCount { get; internal set; }
        public long ElecDocumentSize { get; internal set; }
    }

    /// <summary>What a document (or one version of it) holds: its electronic file and statistics.</summary>
    public interface IDocumentContents
    {
        DocumentStatistics GetStatistics();
        Stream ReadEdoc(out string contentType);
    }

    public class DocumentInfo : EntryInfo, IDocumentContents
    {
        internal DocumentInfo(EntryRecord record, Session session) : base(record, session) { }

        public int PageCount { get { return Record.Pages.Count; } }
        public bool IsElectronicDocument { get { return Record.HasEdoc; } }
        public string Extension { get { return Record.Extension ?? ""; } }
        public string MimeType { get { return Record.MimeType ?? ""; } }
        public bool IsUnderVersionControl { get { return Record.VersionGroup != 0; } }

        public long ElecDocumentSize
        {
            get
            {
                string path = Store.FullPath(Record.EdocFile);
                return path != null && File.Exists(path) ? new FileInfo(path).Length : 0;
            }
        }

        public DateTime ElecDocumentLastModified { get { return Record.Modified; } }

        public DocumentStatistics GetStatistics()
        {
            return new DocumentStatistics
            {
                PageCount = Record.Pages.Count,
                ImagePageCount = Record.Pages.Count(p => !string.IsNullOrEmpty(p.ImageFile)),
                TextPageCount = Record.Pages.Count(p => !string.IsNullOrEmpty(p.TextFile)),
                ElecDocumentSize = ElecDocumentSize,
            };
        }

        /// <summary>The page with the given number (1-based).</summary>
        public PageInfo GetPageInfo(int pageNumber)
        {
            PageRecord page = Record.Pages.FirstOrDefault(p => p.Number == pageNumber);
            if (page == null)
                throw new ObjectNotFoundException("Page " + pageNumber + " of document " + Id + " was not found.");
            return new PageInfo(page, this);
        }

        public PageInfoReader GetPageInfos()
        {
            return new PageInfoReader(Record.Pages.Select(p => new PageInfo(p, this)));
        }

        public PageInfoReader GetPageInfos(PageSet pages)
        {
            var numbers = new HashSet<int>(pages.GetPageNumbers());
            return new PageInfoReader(Record.Pages.Where(p => numbers.Contains(p.Number)).Select(p => new PageInfo(p, this)));
        }

        public ICollection<AnnotationBase> GetAnnotations()
        {
            return Store.Annotations.Where(a => a.EntryId == Id).Select(a => AnnotationBase.Create(a, this)).ToList();
        }

        public ObnevioReadStream ReadEdoc(out string contentType)
        {
            return ReadEdoc(null, out contentType);
        }

        Stream IDocumentContents.ReadEdoc(out string contentType)
        {
            return ReadEdoc(null, out contentType);
        }

        /// <summary>The electronic file, or the given byte range of it.</summary>
        public ObnevioReadStream ReadEdoc(StreamRange range, out string contentType)
        {
            Store.DemandRead(Session.User, Record);
            contentType = MimeType;
            string path = Store.FullPath(Record.EdocFile);
            if (path == null || !File.Exists(path))
                throw new ObjectNotFoundException("Document " + Id + " has no electronic file.");
            byte[] data = File.ReadAllBytes(path);
            if (range != null)
            {
                long start = Math.Min(Math.Max(0, range.Start), data.Length);
                long length = Math.Min(range.End - start + 1, data.Length - start);
                data = data.Skip((int)start).Take((int)length).ToArray();
            }
            return new ObnevioReadStream(data);
        }

        public TagWatermarkCollection GetTagWatermarks()
        {
            return new TagWatermarkCollection(Record.Tags
                .Select(t => Store.Tags.FirstOrDefault(x => x.Id == t.Key))
                .Where(t => t != null && !string.IsNullOrEmpty(t.WatermarkText))
                .Select(t => new TagWatermark(t)));
        }

        /// <summary>The versions of the document, latest first.</summary>
        public IEnumerable<DocumentVersion> GetVersionHistory(VersionStatisticsFlag flags)
        {
            yield return new DocumentVersion(this);
        }

        public IDocumentContents GetLatestVersion()
        {
            return new DocumentVersion(this);
        }

        /// <summary>The version group the document belongs to, or null.</summary>
        public VersionGroup TryGetVersionGroup()
        {
            if (Record.VersionGroup == 0)
                return null;
            var members = Store.Entries.Values
                .Where(e => e.VersionGroup == Record.VersionGroup && Store.CanRead(Session.User, e))
                .OrderBy(e => e.Version)
                .Select(e => new VersionGroupEntry { EntryId = e.Id, Version = e.Version, Note = e.VersionNote })
                .ToArray();
            return new VersionGroup { Id = Record.VersionGroup, Versions = members };
        }
    }

    public class DocumentVersion : IDocumentContents
    {
        private readonly DocumentInfo m_document;

        internal DocumentVersion(DocumentInfo document)
        {
            m_document = document;
        }

        public int Version { get { return Math.Max(1, m_document.Record.Version); } }
        public DocumentStatistics GetStatistics() { return m_document.GetStatistics(); }
        public Stream ReadEdoc(out string contentType) { return m_document.ReadEdoc(out contentType); }
    }

    public class VersionGroup
    {
        public int Id { get; internal set; }
        public VersionGroupEntry[] Versions { get; internal set; }
    }

    public class VersionGroupEntry
    {
        public int EntryId { get; internal set; }
        public int Version { get; internal set; }
        public string Note { get; internal set; }
    }

    public static class Entry
    {
        public static EntryInfo GetEntryInfo(int id, Session session)
        {
            return EntryInfo.Create(id, session);
        }

        public static EntryInfo GetEntryInfo(string path, Session session)
        {
            EntryRecord record = session.Store.EntryByPath(path);
            if (record == null)
                throw new ObjectNotFoundException("Entry " + path + " was not found.");
            return EntryInfo.Create(record.Id, session);
        }

        public static FieldValueCollection GetFieldValues(int id, Session session)
        {
            return EntryInfo.Create(id, session).GetFieldValues();
        }

        public static object GetFieldValue(int id, string fieldName, Session session)
        {
            return EntryInfo.Create(id, session).GetFieldValue(fieldName);
        }

        /// <summary>The entry a shortcut points at (the entry itself when it is no shortcut).</summary>
        public static EntryInfo GetShortcutTarget(int id, Session session)
        {
            EntryInfo entry = EntryInfo.Create(id, session);
            ShortcutInfo shortcut = entry as ShortcutInfo;
            return shortcut == null ? entry : EntryInfo.Create(shortcut.TargetId, session);
        }
    }

    public static class Folder
    {
        public static FolderInfo GetFolderInfo(int id, Session session)
        {
            FolderInfo folder = EntryInfo.Create(id, session) as FolderInfo;
            if (folder == null)
                throw new ObjectNotFoundException("Entry " + id + " is not a folder.");
            return folder;
        }

        public static FolderInfo GetFolderInfo(string path, Session session)
        {
            FolderInfo folder = Entry.GetEntryInfo(path, session) as FolderInfo;
            if (folder == null)
                throw new ObjectNotFoundException("Entry " + path + " is not a folder.");
            return folder;
        }

        public static FolderInfo GetRootFolder(Session session)
        {
            return GetFolderInfo(RepositoryStore.RootId, session);
        }
    }

    public static class Document
    {
        public static DocumentInfo GetDocumentInfo(int id, Session session)
        {
            DocumentInfo doc = EntryInfo.Create(id, session) as DocumentInfo;
            if (doc == null)
                throw new ObjectNotFoundException("Entry " + id + " is not a document.");
            return doc;
        }
    }

    // ---- tags ----

    public interface ITagInfo
    {
        int Id { get; }
        string Name { get; }
    }

    public class TagInfo : ITagInfo
    {
        internal TagInfo(TagRecord tag)
        {
            Id = tag.Id;
            Name = tag.Name;
            Description = tag.Description;
            IsSecure = tag.IsSecure;
            WatermarkText = tag.WatermarkText;
        }

        public int Id { get; private set; }
        public string Name { get; private set; }
        public string Description { get; private set; }
        public bool IsSecure { get; private set; }
        public string WatermarkText { get; private set; }
    }

    public class TagInfoReader : ObnevioObjectReader<ITagInfo>
    {
        internal TagInfoReader(IEnumerable<ITagInfo> items) : base(items) { }
    }

    public static class Tag
    {
        public static TagInfoReader EnumAll(Session session)
        {
            return new TagInfoReader(session.Store.Tags.Select(t => (ITagInfo)new TagInfo(t)));
        }

        /// <summary>The tags the user may see and assign: every tag here.</summary>
        public static TagInfoReader EnumAuthorized(Session session)
        {
            return EnumAll(session);
        }

        public static TagInfo GetInfo(int id, Session session)
        {
            TagRecord tag = session.Store.Tags.FirstOrDefault(t => t.Id == id);
            if (tag == null)
                throw new ObjectNotFoundException("Tag " + id + " was not found.");
            return new TagInfo(tag);
        }

        public static TagInfo GetInfo(string name, Session session)
        {
            TagRecord tag = session.Store.Tags.FirstOrDefault(t => string.Equals(t.Name, name, StringComparison.OrdinalIgnoreCase));
            if (tag == null)
                throw new ObjectNotFoundException("Tag " + name + " was not found.");
            return new TagInfo(tag);
        }

        public static List<PropResponse> GetExtendedProperties(List<PropValue> props, Session session)
        {
            return PropResponse.For(session.Store.Tags.Select(t => t.Name), props);
        }
    }

    public interface IEntryTag
    {
        int TagId { get; }
        string Comment { get; }
    }

    public class EntryTag : IEntryTag
    {
        internal EntryTag(int tagId, string comment, RepositoryStore store)
        {
            TagId = tagId;
            Comment = comment;
            TagRecord tag = store.Tags.FirstOrDefault(t => t.Id == tagId);
            TagName = tag == null ? "" : tag.Name;
            IsSecure = tag != null && tag.IsSecure;
        }

        public int TagId { get; private set; }
        public string TagName { get; private set; }
        public string Comment { get; private set; }
        public bool IsSecure { get; private set; }
    }

    public class AssignedTag : EntryTag
    {
        internal AssignedTag(int tagId, string comment, RepositoryStore store) : base(tagId, comment, store) { }
    }

    public class EntryTagCollection : IEnumerable<EntryTag>
    {
        private readonly List<EntryTag> m_items;

        internal EntryTagCollection(IEnumerable<EntryTag> items)
        {
            m_items = items.ToList();
        }

        public int Count { get { return m_items.Count; } }
        public EntryTag this[int index] { get { return m_items[index]; } }
        public IEnumerator<EntryTag> GetEnumerator() { return m_items.GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return m_items.GetEnumerator(); }
    }

    public class TagWatermark
    {
        internal TagWatermark(TagRecord tag)
        {
            WatermarkText = tag.WatermarkText;
            WatermarkTextSize = 10;
            WatermarkRotation = 45;
            WatermarkIntensity = 30;
            WatermarkPosition = WatermarkPosition.Center;
        }

        public string WatermarkText { get; private set; }
        public int WatermarkTextSize { get; private set; }
        public int WatermarkRotation { get; private set; }
        public int WatermarkIntensity { get; private set; }
        public WatermarkPosition WatermarkPosition { get; private set; }
    }

    public class TagWatermarkCollection : IEnumerable<TagWatermark>
    {
        private readonly List<TagWatermark> m_items;

        internal TagWatermarkCollection(IEnumerable<TagWatermark> items)
        {
            m_items = items.ToList();
        }

        public int Count { get { return m_items.Count; } }
        public TagWatermark this[int index] { get { return m_items[index]; } }
        public IEnumerator<TagWatermark> GetEnumerator() { return m_items.GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return m_items.GetEnumerator(); }
    }

    // ---- links ----

    public interface IEntryLinkInfo
    {
        int SourceId { get; }
        int TargetId { get; }
        int EntryLinkTypeId { get; }
    }

    public class EntryLinkInfo : IEntryLinkInfo
    {
        internal EntryLinkInfo(LinkRecord link, RepositoryStore store)
        {
            Id = link.Id;
            EntryLinkTypeId = link.TypeId;
            SourceId = link.SourceId;
            TargetId = link.TargetId;
            SourcePath = store.PathOf(store.Entry(link.SourceId));
            TargetPath = store.PathOf(store.Entry(link.TargetId));
        }

        public int Id { get; private set; }
        public int EntryLinkTypeId { get; private set; }
        public int SourceId { get; private set; }
        public int TargetId { get; private set; }
        public string SourcePath { get; private set; }
        public string TargetPath { get; private set; }
    }

    /// <summary>The links of an entry; the indexer is 1-based like the listings.</summary>
    public class EntryLinkCollection : IEnumerable<EntryLinkInfo>
    {
        private readonly List<EntryLinkInfo> m_items;

        internal EntryLinkCollection(IEnumerable<EntryLinkInfo> items)
        {
            m_items = items.ToList();
        }

        public int Count { get { return m_items.Count; } }
        public EntryLinkInfo this[int index] { get { return m_items[index - 1]; } }
        public IEnumerator<EntryLinkInfo> GetEnumerator() { return m_items.GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return m_items.GetEnumerator(); }
    }

    public interface IEntryLinkTypeInfo
    {
        int Id { get; }
        string SourceLabel { get; }
        string TargetLabel { get; }
    }

    public class EntryLinkTypeInfo : IEntryLinkTypeInfo
    {
        internal EntryLinkTypeInfo(LinkTypeRecord type)
        {
            Id = type.Id;
            SourceLabel = type.SourceLabel;
            TargetLabel = type.TargetLabel;
            Description = type.Description;
        }

        public int Id { get; private set; }
        public string SourceLabel { get; private set; }
        public string TargetLabel { get; private set; }
        public string Description { get; private set; }
    }

    public class EntryLinkTypeInfoReader : ObnevioObjectReader<IEntryLinkTypeInfo>
    {
        internal EntryLinkTypeInfoReader(IEnumerable<IEntryLinkTypeInfo> items) : base(items) { }
    }

    public static class EntryLinkType
    {
        public static EntryLinkTypeInfoReader EnumAll(Session session)
        {
            return new EntryLinkTypeInfoReader(session.Store.LinkTypes.Select(t => (IEntryLinkTypeInfo)new EntryLinkTypeInfo(t)));
        }

        public static EntryLinkTypeInfo GetInfo(int id, Session session)
        {
            LinkTypeRecord type = session.Store.LinkTypes.FirstOrDefault(t => t.Id == id);
            if (type == null)
                throw new ObjectNotFoundException("Link type " + id + " was not found.");
            return new EntryLinkTypeInfo(type);
        }
    }

    // ---- volumes ----

    public class VolumeInfo
    {
        private readonly Session m_session;

        internal VolumeInfo(VolumeRecord volume, Session session)
        {
            Id = volume.Id;
            Name = volume.Name;
            m_session = session;
        }

        public int Id { get; private set; }
        public string Name { get; private set; }

        public VolumeRights GetEffectiveRights()
        {
            return Volume.GetEffectiveRights(Name, m_session);
        }
    }

    public class VolumeInfoReader : ObnevioObjectReader<VolumeInfo>
    {
        internal VolumeInfoReader(IEnumerable<VolumeInfo> items) : base(items) { }
    }

    public static class Volume
    {
        public static VolumeInfoReader EnumAll(Session session)
        {
            return new VolumeInfoReader(session.Store.Volumes.Select(v => new VolumeInfo(v, session)));
        }

        /// <summary>Every user of a repository here may read its volumes.</summary>
        public static VolumeRights GetEffectiveRights(string volumeName, ISession session)
        {
            Session s = (Session)session;
            if (!s.IsConnected)
                throw new NoConnectionException();
            return VolumeRights.All;
        }
    }
}
