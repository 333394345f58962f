// Stand-in for the repository server's SDK: the in-process repository, read from a folder of plain files.
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Xml.Linq;

namespace Obnevio.RepositoryAccess
{
    /// <summary>
    /// One repository kept in a folder: repository.xml (users, fields, templates, tags, link types, volumes,
    /// entries with their field values, tags and pages, links, annotations, audit reasons, options), the page
    /// images and texts and electronic files it names (paths relative to the folder), attributes.xml (trustee
    /// attributes, written by Save) and audit.log (one tab-separated line per audit event: UTC time, user,
    /// event, entry id, reason id, comment, format).
    /// repository.xml: &lt;repository name&gt; with options/option(name, value); users/user(name, password, sid,
    /// features, privileges, denyFolders, browseOnly (entries they may list and open but not read), type="group");
    /// volumes/volume(id, name); fields/field(id, name, type,
    /// length, format, pattern, currency, constraint, default, required, multiValue; item children);
    /// templates/template(id, name, color; field(name, group) and group(id, name) children); tags/tag(id, name,
    /// description, secure, watermark); linktypes/linktype(id, source, target, description); entries/folder,
    /// document, shortcut(id, name, parent, creator, created, modified, template, volume, target, edoc,
    /// extension, mime, versionGroup, version, versionNote; field(name) values, tag(id, comment) and
    /// page(number, image, text, dpi, left, top, charWidth, lineHeight) children); links/link(id, type, source,
    /// target); annotations/annotation(id, entry, page, type, color, text, comment, creator, created,
    /// textStart, textEnd, x, y, width, height, reason, file, fileName, mime); auditreasons/reason(id, event,
    /// text); watermarks/watermark(text). Values are invariant culture, dates ISO 8601 (UTC for times).
    /// </summary>
    internal class RepositoryStore
    {
        internal const string DataFolderSetting = "ObnevioRepositoryData";
        internal const int RootId = 1;
        private static readonly Dictionary<string, RepositoryStore> s_stores = new Dictionary<string, RepositoryStore>(StringComparer.OrdinalIgnoreCase);
        private static readonly string[] s_localNames = { "localhost", "127.0.0.1", "::1", "." };

        internal readonly object Sync = new object();
        internal string Folder;
        internal string Name;
        internal XDocument Document;
        internal Dictionary<string, string> Options = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        internal List<UserRecord> Users = new List<UserRecord>();
        internal List<VolumeRecord> Volumes = new List<VolumeRecord>();
        internal List<FieldRecord> Fields = new List<FieldRecord>();
        internal List<TemplateRecord> Templates = new List<TemplateRecord>();
        internal List<TagRecord> Tags = new List<TagRecord>();
        internal List<LinkTypeRecord> LinkTypes = new List<LinkTypeRecord>();
        internal Dictionary<int, EntryRecord> Entries = new Dictionary<int, EntryRecord>();
        internal List<LinkRecord> Links = new List<LinkRecord>();
        internal List<AnnotationRecord> Annotations = new List<AnnotationRecord>();
        internal List<AuditReasonRecord> AuditReasons = new List<AuditReasonRecord>();
        internal List<string> Watermarks = new List<string>();

        /// <summary>
        /// The folder that holds the repositories of this machine: the app setting or environment variable
        /// ObnevioRepositoryData, else the folder RepositoryData beside this assembly.
        /// </summary>
        internal static string DataFolder
        {
            get
            {
                string path = null;
                try { path = ConfigurationManager.AppSettings[DataFolderSetting]; }
                catch (ConfigurationException) { }
                if (string.IsNullOrEmpty(path))
                    path = Environment.GetEnvironmentVariable(DataFolderSetting);
                if (string.IsNullOrEmpty(path))
                {
                    // CodeBase is where the assembly was loaded from (ASP.NET runs a shadow copy).
                    string assemblyPath = new Uri(typeof(RepositoryStore).Assembly.CodeBase).LocalPath;
                    path = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(assemblyPath), "RepositoryData");
                }
                return path;
            }
        }

        /// <summary>True when the server name names this machine.</summary>
        internal static bool IsLocalServer(string serverName)
        {
            if (string.IsNullOrEmpty(serverName))
                return false;
            string name = serverName.Trim();
            int colon = name.LastIndexOf(':');
            if (colon > 0 && !name.EndsWith("]") && name.Count(c => c == ':') == 1)
                name = name.Substring(0, colon);
            return s_localNames.Contains(name, StringComparer.OrdinalIgnoreCase)
                || string.Equals(name, Environment.MachineName, StringComparison.OrdinalIgnoreCase);
        }

        internal static IEnumerable<string> RepositoryNames(string serverName)
        {
            if (!IsLocalServer(serverName))
                throw new ObnevioRepositoryException(ErrorCodes.ServerUnreachable, "The repository server " + serverName + " could not be reached.");
            string root = DataFolder;
            if (!Directory.Exists(root))
                return new string[0];
            return Directory.GetDirectories(root)
                .Where(d => File.Exists(System.IO.Path.Combine(d, "repository.xml")))
                .Select(d => System.IO.Path.GetFileName(d))
                .OrderBy(n => n, StringComparer.OrdinalIgnoreCase)
                .ToList();
        }

        internal static RepositoryStore Open(string serverName, string repositoryName)
        {
            if (!IsLocalServer(serverName))
                throw new ObnevioRepositoryException(ErrorCodes.ServerUnreachable, "The repository server " + serverName + " could not be reached.");
            string folder = System.IO.Path.Combine(DataFolder, repositoryName ?? "");
            if (string.IsNullOrEmpty(repositoryName) || !File.Exists(System.IO.Path.Combine(folder, "repository.xml")))
                throw new ObnevioRepositoryException(ErrorCodes.InvalidObjectName, "The repository " + repositoryName + " does not exist on " + serverName + ".");
            string key = System.IO.Path.GetFullPath(folder);
            lock (s_stores)
            {
                RepositoryStore store;
                if (!s_stores.TryGetValue(key, out store))
                {
                    store = new RepositoryStore(key);
                    s_stores[key] = store;
                }
                return store;
            }
        }

        private RepositoryStore(string folder)
        {
            Folder = folder;
            Load();
        }

        internal string FullPath(string relative)
        {
            return string.IsNullOrEmpty(relative) ? null : System.IO.Path.Combine(Folder, relative.Replace('/', System.IO.Path.DirectorySeparatorChar));
        }

        private static string A(XElement e, string name, string def = null)
        {
            XAttribute a = e.Attribute(name);
            return a == null ? def : a.Value;
        }

        private static int I(XElement e, string name, int def = 0)
        {
            string s = A(e, name);
            int v;
            return s != null && int.TryParse(s, NumberStyles.Integer, CultureInfo.InvariantCulture, out v) ? v : def;
        }

        private static bool B(XElement e, string name)
        {
            return string.Equals(A(e, name), "true", StringComparison.OrdinalIgnoreCase);
        }

        private static DateTime D(XElement e, string name)
        {
            string s = A(e, name);
            DateTime d;
            return s != null && DateTime.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal, out d)
                ? DateTime.SpecifyKind(d, DateTimeKind.Utc) : new DateTime(2024, 1, 1, 0, 0, 0, DateTimeKind.Utc);
        }

        private static T E<T>(string s, T def) where T : struct
        {
            T v;
            return s != null && Enum.TryParse(s, true, out v) ? v : def;
        }

        private void Load()
        {
            Document = XDocument.Load(System.IO.Path.Combine(Folder, "repository.xml"));
            XElement root = Document.Root;
            Name = A(root, "name", System.IO.Path.GetFileName(Folder));
            foreach (XElement o in root.Elements("options").Elements("option"))
                Options[A(o, "name")] = A(o, "value", o.Value);
            foreach (XElement u in root.Elements("users").Elements("user"))
            {
                var user = new UserRecord
                {
                    Element = u,
                    Name = A(u, "name"),
                    FullName = A(u, "fullName", A(u, "name")),
                    Password = A(u, "password", ""),
                    Sid = A(u, "sid"),
                    Features = ParseFlags<FeatureRights>(A(u, "features", "All")),
                    Privileges = ParseFlags<Privileges>(A(u, "privileges", "None")),
                    MustChangePassword = B(u, "mustChangePassword"),
                    IsGroup = string.Equals(A(u, "type"), "group", StringComparison.OrdinalIgnoreCase),
                };
                foreach (string id in (A(u, "denyFolders", "")).Split(new[] { ' ', ',' }, StringSplitOptions.RemoveEmptyEntries))
                    user.DeniedEntries.Add(int.Parse(id, CultureInfo.InvariantCulture));
                foreach (string id in (A(u, "browseOnly", "")).Split(new[] { ' ', ',' }, StringSplitOptions.RemoveEmptyEntries))
                    user.BrowseOnlyEntries.Add(int.Parse(id, CultureInfo.InvariantCulture));
                Users.Add(user);
            }
            foreach (XElement v in root.Elements("volumes").Elements("volume"))
                Volumes.Add(new VolumeRecord { Id = I(v, "id"), Name = A(v, "name") });
            foreach (XElement f in root.Elements("fields").Elements("field"))
            {
                Fields.Add(new FieldRecord
                {
                    Id = I(f, "id"),
                    Name = A(f, "name"),
                    Type = E(A(f, "type"), FieldType.String),
                    Length = I(f, "length", 0),
                    Format = E(A(f, "format"), FieldFormat.None),
                    FormatPattern = A(f, "pattern"),
                    Currency = A(f, "currency", ""),
                    Constraint = A(f, "constraint", ""),
                    ConstraintError = A(f, "constraintError", ""),
                    DefaultValue = A(f, "default"),
                    IsRequired = B(f, "required"),
                    IsMultiValue = B(f, "multiValue"),
                    IsIndexed = !string.Equals(A(f, "indexed"), "false", StringComparison.OrdinalIgnoreCase),
                    Items = f.Elements("item").Select(i => i.Value).ToList(),
                });
            }
            foreach (XElement t in root.Elements("templates").Elements("template"))
            {
                var tr = new TemplateRecord { Id = I(t, "id"), Name = A(t, "name"), Color = A(t, "color") };
                foreach (XElement fr in t.Elements("field"))
                {
                    FieldRecord field = FieldByName(A(fr, "name"));
                    if (field != null)
                    {
                        tr.Fields.Add(field);
                        tr.GroupIds.Add(I(fr, "group", 0));
                    }
                }
                foreach (XElement g in t.Elements("group"))
                    tr.GroupNames[I(g, "id")] = A(g, "name");
                Templates.Add(tr);
            }
            foreach (XElement t in root.Elements("tags").Elements("tag"))
                Tags.Add(new TagRecord { Id = I(t, "id"), Name = A(t, "name"), Description = A(t, "description", ""), IsSecure = B(t, "secure"), WatermarkText = A(t, "watermark", "") });
            foreach (XElement l in root.Elements("linktypes").Elements("linktype"))
                LinkTypes.Add(new LinkTypeRecord { Id = I(l, "id"), SourceLabel = A(l, "source"), TargetLabel = A(l, "target"), Description = A(l, "description", "") });
            foreach (XElement e in root.Elements("entries").Elements())
            {
                var er = new EntryRecord
                {
                    Id = I(e, "id"),
                    ParentId = I(e, "parent"),
                    Name = A(e, "name", ""),
                    Type = e.Name.LocalName == "folder" ? EntryType.Folder
                        : e.Name.LocalName == "shortcut" ? EntryType.Shortcut : EntryType.Document,
                    Creator = A(e, "creator", "admin"),
                    Created = D(e, "created"),
                    Modified = e.Attribute("modified") != null ? D(e, "modified") : D(e, "created"),
                    TemplateName = A(e, "template", ""),
                    VolumeName = A(e, "volume", Volumes.Count > 0 ? Volumes[0].Name : ""),
                    TargetId = I(e, "target"),
                    EdocFile = A(e, "edoc"),
                    Extension = A(e, "extension", ""),
                    MimeType = A(e, "mime", ""),
                    VersionGroup = I(e, "versionGroup"),
                    Version = I(e, "version"),
                    VersionNote = A(e, "versionNote", ""),
                };
                foreach (XElement fv in e.Elements("field"))
                {
                    FieldRecord field = FieldByName(A(fv, "name"));
                    if (field == null)
                        continue;
                    List<object> values;
                    if (!er.FieldValues.TryGetValue(field.Name, out values))
                        er.FieldValues[field.Name] = values = new List<object>();
                    values.Add(field.Parse(fv.Value));
                }
                foreach (XElement t in e.Elements("tag"))
                    er.Tags.Add(new KeyValuePair<int, string>(I(t, "id"), A(t, "comment", "")));
                foreach (XElement p in e.Elements("page"))
                {
                    er.Pages.Add(new PageRecord
                    {
                        Id = er.Id * 1000 + I(p, "number"),
                        EntryId = er.Id,
                        Number = I(p, "number"),
                        ImageFile = A(p, "image"),
                        TextFile = A(p, "text"),
                        XResolution = I(p, "dpi", 96),
                        YResolution = I(p, "dpi", 96),
                        Left = I(p, "left", 20),
                        Top = I(p, "top", 20),
                        CharWidth = I(p, "charWidth", 8),
                        LineHeight = I(p, "lineHeight", 16),
                    });
                }
                er.Pages.Sort((a, b) => a.Number.CompareTo(b.Number));
                Entries[er.Id] = er;
            }
            foreach (EntryRecord er in Entries.Values)
            {
                EntryRecord parent;
                if (Entries.TryGetValue(er.ParentId, out parent) && er.Id != er.ParentId)
                    parent.Children.Add(er);
            }
            foreach (XElement l in root.Elements("links").Elements("link"))
                Links.Add(new LinkRecord { Id = I(l, "id"), TypeId = I(l, "type"), SourceId = I(l, "source"), TargetId = I(l, "target") });
            foreach (XElement a in root.Elements("annotations").Elements("annotation"))
            {
                Annotations.Add(new AnnotationRecord
                {
                    Id = I(a, "id"),
                    EntryId = I(a, "entry"),
                    PageNumber = I(a, "page", 1),
                    Type = E(A(a, "type"), AnnotationType.Note),
                    Color = A(a, "color", "#FFFF00"),
                    Text = A(a, "text", ""),
                    Comment = A(a, "comment", ""),
                    Creator = A(a, "creator", "admin"),
                    Created = D(a, "created"),
                    Modified = a.Attribute("modified") != null ? D(a, "modified") : D(a, "created"),
                    TextStart = I(a, "textStart"),
                    TextEnd = I(a, "textEnd"),
                    X = I(a, "x"),
                    Y = I(a, "y"),
                    Width = I(a, "width"),
                    Height = I(a, "height"),
                    ReasonId = I(a, "reason"),
                    AttachmentFile = A(a, "file"),
                    AttachmentName = A(a, "fileName"),
                    AttachmentMimeType = A(a, "mime", "application/octet-stream"),
                });
            }
            foreach (XElement r in root.Elements("auditreasons").Elements("reason"))
                AuditReasons.Add(new AuditReasonRecord { Id = I(r, "id"), EventType = E(A(r, "event"), Audit.AuditEventType.Export), Text = A(r, "text", r.Value) });
            foreach (XElement w in root.Elements("watermarks").Elements("watermark"))
                Watermarks.Add(A(w, "text", w.Value));
        }

        private static T ParseFlags<T>(string s) where T : struct
        {
            int result = 0;
            foreach (string part in s.Split(new[] { ' ', ',' }, StringSplitOptions.RemoveEmptyEntries))
            {
                T v;
                if (Enum.TryParse(part, true, out v))
                    result |= Convert.ToInt32(v);
            }
            return (T)Enum.ToObject(typeof(T), result);
        }

        internal UserRecord UserByName(string name)
        {
            return Users.FirstOrDefault(u => !u.IsGroup && string.Equals(u.Name, name, StringComparison.OrdinalIgnoreCase));
        }

        internal UserRecord UserBySid(string sid)
        {
            return Users.FirstOrDefault(u => string.Equals(u.Sid, sid, StringComparison.OrdinalIgnoreCase));
        }

        internal FieldRecord FieldByName(string name)
        {
            return Fields.FirstOrDefault(f => string.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase));
        }

        internal TemplateRecord TemplateByName(string name)
        {
            return Templates.FirstOrDefault(t => string.Equals(t.Name, name, StringComparison.OrdinalIgnoreCase));
        }

        internal EntryRecord Entry(int id)
        {
            EntryRecord e;
            return Entries.TryGetValue(id, out e) ? e : null;
        }

        internal string PathOf(EntryRecord e)
        {
            if (e == null)
                return null;
            if (e.Id == RootId)
                return "\\";
            var parts = new List<string>();
            var seen = new HashSet<int>();
            while (e != null && e.Id != RootId && seen.Add(e.Id))
            {
                parts.Insert(0, e.Name);
                e = Entry(e.ParentId);
            }
            return "\\" + string.Join("\\", parts);
        }

        internal EntryRecord EntryByPath(string path)
        {
            if (path == null)
                return null;
            string p = path.Trim().TrimEnd('\\');
            if (p.Length == 0)
                return Entry(1);
            if (!p.StartsWith("\\"))
                p = "\\" + p;
            return Entries.Values.FirstOrDefault(e => string.Equals(PathOf(e), p, StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>True when the entry lies in (or is) the folder with the given id.</summary>
        internal bool IsWithin(EntryRecord e, int folderId)
        {
            var seen = new HashSet<int>();
            while (e != null && seen.Add(e.Id))
            {
                if (e.Id == folderId)
                    return true;
                e = Entry(e.ParentId);
            }
            return false;
        }

        internal bool CanRead(UserRecord user, EntryRecord e)
        {
            if (user == null || e == null)
                return false;
            foreach (int denied in user.DeniedEntries)
                if (IsWithin(e, denied))
                    return false;
            return true;
        }

        /// <summary>The user's rights on the entry: none where it is closed to them, browse only where it lies in
        /// (or is) one of their browse-only entries, all otherwise.</summary>
        internal EntryRights RightsOf(UserRecord user, EntryRecord e)
        {
            if (!CanRead(user, e))
                return EntryRights.None;
            return user.BrowseOnlyEntries.Any(id => IsWithin(e, id)) ? EntryRights.Browse : EntryRights.All;
        }

        /// <summary>Refuses the contents (page images and texts, files) of an entry the user may not read.</summary>
        internal void DemandRead(UserRecord user, EntryRecord e)
        {
            if (!RightsOf(user, e).HasFlag(EntryRights.Read))
                throw new ObnevioRepositoryException(ErrorCodes.AccessDenied, "Access denied to the contents of entry " + e.Id + ".");
        }

        internal string ReadText(PageRecord page)
        {
            string path = FullPath(page.TextFile);
            return path != null && File.Exists(path) ? File.ReadAllText(path) : "";
        }

        internal void SaveDocument()
        {
            lock (Sync)
                Document.Save(System.IO.Path.Combine(Folder, "repository.xml"));
        }

        // ---- trustee attributes (attributes.xml) ----

        private string AttributesPath { get { return System.IO.Path.Combine(Folder, "attributes.xml"); } }

        internal Dictionary<string, string> ReadAttributes(string sid)
        {
            var result = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            lock (Sync)
            {
                if (!File.Exists(AttributesPath))
                    return result;
                XDocument doc = XDocument.Load(AttributesPath);
                XElement t = doc.Root.Elements("trustee").FirstOrDefault(x => string.Equals(A(x, "sid"), sid, StringComparison.OrdinalIgnoreCase));
                if (t != null)
                    foreach (XElement a in t.Elements("attribute"))
                        result[A(a, "name")] = a.Value;
            }
            return result;
        }

        internal void WriteAttributes(string sid, IDictionary<string, string> changed, IEnumerable<string> removed)
        {
            lock (Sync)
            {
                XDocument doc = File.Exists(AttributesPath) ? XDocument.Load(AttributesPath) : new XDocument(new XElement("attributes"));
                XElement t = doc.Root.Elements("trustee").FirstOrDefault(x => string.Equals(A(x, "sid"), sid, StringComparison.OrdinalIgnoreCase));
                if (t == null)
                    doc.Root.Add(t = new XElement("trustee", new XAttribute("sid", sid)));
                foreach (string name in removed)
                    t.Elements("attribute").Where(a => string.Equals(A(a, "name"), name, StringComparison.OrdinalIgnoreCase)).Remove();
                foreach (KeyValuePair<string, string> kv in changed)
                {
                    XElement a = t.Elements("attribute").FirstOrDefault(x => string.Equals(A(x, "name"), kv.Key, StringComparison.OrdinalIgnoreCase));
                    if (a == null)
                        t.Add(a = new XElement("attribute", new XAttribute("name", kv.Key)));
                    a.Value = kv.Value ?? "";
                }
                doc.Save(AttributesPath);
            }
        }

        // ---- audit (audit.log) ----

        internal void WriteAudit(string user, string eventType, int entryId, int reasonId, string comment, string format)
        {
            string line = string.Join("\t", new[]
            {
                DateTime.UtcNow.ToString("o", CultureInfo.InvariantCulture), user ?? "", eventType ?? "",
                entryId.ToString(CultureInfo.InvariantCulture), reasonId.ToString(CultureInfo.InvariantCulture),
                (comment ?? "").Replace('\t', ' ').Replace('\r', ' ').Replace('\n', ' '), format ?? ""
            });
            lock (Sync)
                File.AppendAllText(System.IO.Path.Combine(Folder, "audit.log"), line + Environment.NewLine);
        }
    }

    internal class UserRecord
    {
        internal XElement Element;
        internal string Name, FullName, Password, Sid;
        internal FeatureRights Features;
        internal Privileges Privileges;
        internal bool MustChangePassword, IsGroup;
        internal List<int> DeniedEntries = new List<int>();
        internal List<int> BrowseOnlyEntries = new List<int>();
    }

    internal class VolumeRecord { internal int Id; internal string Name; }

    internal class FieldRecord
    {
        internal int Id, Length;
        internal string Name, FormatPattern, Currency, Constraint, ConstraintError, DefaultValue;
        internal FieldType Type;
        internal FieldFormat Format;
        internal bool IsRequired, IsMultiValue, IsIndexed;
        internal List<string> Items = new List<string>();

        /// <summary>Turns a stored value (invariant culture, ISO dates) into the value the SDK hands out.</summary>
        internal object Parse(string s)
        {
            switch (Type)
            {
                case FieldType.Number:
                    decimal d;
                    return decimal.TryParse(s, NumberStyles.Number, CultureInfo.InvariantCulture, out d) ? (object)d : s;
                case FieldType.Integer:
                case FieldType.ShortInteger:
                case FieldType.LongInteger:
                    long l;
                    return long.TryParse(s, NumberStyles.Integer, CultureInfo.InvariantCulture, out l) ? (object)l : s;
                case FieldType.Date:
                case FieldType.DateTime:
                    DateTime dt;
                    return DateTime.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.None, out dt) ? (object)dt : s;
                case FieldType.Time:
                    TimeSpan t;
                    return TimeSpan.TryParse(s, CultureInfo.InvariantCulture, out t) ? (object)new Common.TimeOfDay(t.Hours, t.Minutes, t.Seconds) : s;
                default:
                    return s;
            }
        }
    }

    internal class TemplateRecord
    {
        internal int Id;
        internal string Name, Color;
        internal List<FieldRecord> Fields = new List<FieldRecord>();
        internal List<int> GroupIds = new List<int>();
        internal Dictionary<int, string> GroupNames = new Dictionary<int, string>();
    }

    internal class TagRecord { internal int Id; internal string Name, Description, WatermarkText; internal bool IsSecure; }

    internal class LinkTypeRecord { internal int Id; internal string SourceLabel, TargetLabel, Description; }

    internal class LinkRecord { internal int Id, TypeId, SourceId, TargetId; }

    internal class AuditReasonRecord { internal int Id; internal Audit.AuditEventType EventType; internal string Text; }

    internal class EntryRecord
    {
        internal int Id, ParentId, TargetId, VersionGroup, Version;
        internal string Name, Creator, TemplateName, VolumeName, EdocFile, Extension, MimeType, VersionNote;
        internal EntryType Type;
        internal DateTime Created, Modified;
        internal Dictionary<string, List<object>> FieldValues = new Dictionary<string, List<object>>(StringComparer.OrdinalIgnoreCase);
        internal List<KeyValuePair<int, string>> Tags = new List<KeyValuePair<int, string>>();
        internal List<PageRecord> Pages = new List<PageRecord>();
        internal List<EntryRecord> Children = new List<EntryRecord>();

        internal bool IsFolder { get { return Type == EntryType.Folder || Type == EntryType.RecordSeries; } }

        internal bool HasEdoc { get { return Type == EntryType.Document && !string.IsNullOrEmpty(EdocFile); } }
    }

    internal class PageRecord
    {
        internal int Id, EntryId, Number, XResolution, YResolution, Left, Top, CharWidth, LineHeight;
        internal string ImageFile, TextFile;
    }

    internal class AnnotationRecord
    {
        internal int Id, EntryId, PageNumber, TextStart, TextEnd, X, Y, Width, Height, ReasonId;
        internal AnnotationType Type;
        internal string Color, Text, Comment, Creator, AttachmentFile, AttachmentName, AttachmentMimeType;
        internal DateTime Created, Modified;
    }
}
