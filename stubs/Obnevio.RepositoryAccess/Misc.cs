// Stand-in for the repository server's SDK: options, watermarks, tokens, audit, data queries, records, tracing.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;
using Obnevio.RepositoryAccess.Audit;

namespace Obnevio.RepositoryAccess
{
    /// <summary>Repository options (options element of repository.xml) and the repository watermark.</summary>
    public class RepositoryOptions
    {
        private readonly Session m_session;

        public RepositoryOptions(Session session)
        {
            m_session = session;
        }

        /// <summary>The option's value, or null when the repository does not set it.</summary>
        public static string GetOption(string name, Session session)
        {
            string value;
            return session.Store.Options.TryGetValue(name, out value) ? value : null;
        }

        public string GetOptionInstance(string name, Session session)
        {
            return GetOption(name, session);
        }

        private string Get(string name, string def)
        {
            return GetOption(name, m_session) ?? def;
        }

        private int GetInt(string name, int def)
        {
            int v;
            return int.TryParse(GetOption(name, m_session), NumberStyles.Integer, CultureInfo.InvariantCulture, out v) ? v : def;
        }

        public string WatermarkText { get { return Get("WatermarkText", ""); } }
        public string WatermarkHeader { get { return Get("WatermarkHeader", ""); } }
        public string WatermarkFooter { get { return Get("WatermarkFooter", ""); } }
        public int WatermarkPointSize { get { return GetInt("WatermarkPointSize", 24); } }
        public int WatermarkHeaderPointSize { get { return GetInt("WatermarkHeaderPointSize", 10); } }
        public int WatermarkFooterPointSize { get { return GetInt("WatermarkFooterPointSize", 10); } }
        public int WatermarkRotationAngle { get { return GetInt("WatermarkRotationAngle", 45); } }
        public int WatermarkXPosition { get { return GetInt("WatermarkXPosition", 1); } }
        public int WatermarkYPosition { get { return GetInt("WatermarkYPosition", 1); } }
    }

    /// <summary>The watermark texts the repository offers for printing and export.</summary>
    public class WatermarkCollection : IEnumerable<string>
    {
        private readonly List<string> m_items;

        internal WatermarkCollection(IEnumerable<string> items)
        {
            m_items = items.ToList();
        }

        public int Count { get { return m_items.Count; } }
        public string this[int index] { get { return m_items[index]; } }
        public IEnumerator<string> GetEnumerator() { return m_items.GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return m_items.GetEnumerator(); }
    }

    public class ClassificationLevelInfo
    {
        public int LevelNumber { get; internal set; }
        public string Name { get; internal set; }
        public string Description { get; internal set; }
    }

    /// <summary>The entry tokens are replaced for.</summary>
    public interface ITokenSubstitutionContext
    {
        EntryInfo Entry { get; }
    }

    internal class EntryTokenContext : ITokenSubstitutionContext
    {
        public EntryInfo Entry { get; set; }
    }

    /// <summary>Replaces %(Token) in a text: UserName, Date, Time, DateTime, and with an entry Name, Id, Path.</summary>
    public class TokenSubstituter
    {
        private static readonly Regex s_token = new Regex(@"%\(([^()]*)\)");
        private readonly Session m_session;
        private bool m_system;

        public TokenSubstituter(Session session)
        {
            m_session = session;
        }

        public void RegisterSystemTokens()
        {
            m_system = true;
        }

        public static ITokenSubstitutionContext GetDefaultContext(EntryInfo entry)
        {
            return new EntryTokenContext { Entry = entry };
        }

        public string SubstituteTokens(string text, ITokenSubstitutionContext context, SessionLocale locale)
        {
            if (string.IsNullOrEmpty(text))
                return text;
            DateTime now = locale != null ? locale.ToLocalTime(DateTime.UtcNow) : DateTime.Now;
            CultureInfo ci = m_session.Locale;
            return s_token.Replace(text, m =>
            {
                string name = m.Groups[1].Value;
                EntryInfo entry = context == null ? null : context.Entry;
                switch (name.ToLowerInvariant())
                {
                    case "%%": return "%";
                    case "username": return m_system ? m_session.UserName : m.Value;
                    case "date": return m_system ? now.ToString("d", ci) : m.Value;
                    case "time": return m_system ? now.ToString("t", ci) : m.Value;
                    case "datetime": return m_system ? now.ToString("g", ci) : m.Value;
                    case "name": case "entryname": return entry != null ? entry.Name : m.Value;
                    case "id": case "entryid": return entry != null ? entry.Id.ToString(CultureInfo.InvariantCulture) : m.Value;
                    case "path": case "entrypath": return entry != null ? entry.Path : m.Value;
                    default: return m.Value;
                }
            });
        }
    }

    /// <summary>Call timing events of the SDK.</summary>
    public static class PerformanceMonitor
    {
        public class PerformanceEventArgs : EventArgs
        {
            public string OperationName { get; set; }
            public string OperationType { get; set; }
            public int ElapsedTime { get; set; }
            public DateTime Timestamp { get; set; }
            public int ThreadId { get; set; }
            public string Repository { get; set; }
            public string UserName { get; set; }
            public string Request { get; set; }
        }

        public delegate void PerformanceEventHandler(PerformanceEventArgs e);

        public static event PerformanceEventHandler PerformanceEvent;

        public static bool IsInitialized { get; private set; }

        public static void InitializePerformanceMonitor()
        {
            IsInitialized = true;
        }

        public static void ShutdownPerformanceMonitor()
        {
            IsInitialized = false;
        }

        internal static void Report(string operation, string type, int elapsedMilliseconds, Session session)
        {
            PerformanceEventHandler handler = PerformanceEvent;
            if (!IsInitialized || handler == null)
                return;
            handler(new PerformanceEventArgs
            {
                OperationName = operation,
                OperationType = type,
                ElapsedTime = elapsedMilliseconds,
                Timestamp = DateTime.UtcNow,
                ThreadId = System.Threading.Thread.CurrentThread.ManagedThreadId,
                Repository = session != null && session.Repository != null ? session.Repository.Name : null,
                UserName = session != null ? session.UserName : null,
            });
        }
    }

    /// <summary>Method tracing of the SDK: writes nothing here.</summary>
    public static class MethodTracer
    {
        public static string TraceDirectory { get; private set; }

        public static void InitializeMethodTracer(string traceDirectory)
        {
            TraceDirectory = traceDirectory;
        }
    }

    public class CloudTicketRequestSettings
    {
        public string AccountId { get; set; }
        public string UserName { get; set; }
        public string Password { get; set; }
        public Uri CustomEndpoint { get; set; }
    }

    /// <summary>A cloud sign-in ticket: no cloud ticket service serves this stand-in.</summary>
    public class CloudTicket
    {
        public static CloudTicket GetTicket(CloudTicketRequestSettings settings)
        {
            throw new ObnevioRepositoryException(ErrorCodes.AccessDenied, "No cloud ticket service is available.");
        }

        public string GetSamlToken()
        {
            throw new ObnevioRepositoryException(ErrorCodes.AccessDenied, "No cloud ticket service is available.");
        }
    }
}

namespace Obnevio.RepositoryAccess.Audit
{
    /// <summary>An audit reason (auditreasons element of repository.xml).</summary>
    public class AuditReason
    {
        private readonly Session m_session;

        public AuditReason(int id, Session session)
        {
            Id = id;
            m_session = session;
            Refresh(false);
        }

        public int Id { get; private set; }
        public string ReasonText { get; private set; }
        public AuditEventType EventType { get; private set; }

        public void Refresh(bool force)
        {
            AuditReasonRecord r = m_session.Store.AuditReasons.FirstOrDefault(x => x.Id == Id);
            if (r == null)
                throw new ObjectNotFoundException("Audit reason " + Id + " was not found.");
            ReasonText = r.Text;
            EventType = r.EventType;
        }
    }

    /// <summary>An audit event; ReportAuditEvent appends it to the repository's audit.log.</summary>
    public class AuditEvent
    {
        private readonly Session m_session;

        public AuditEvent(AuditEventType type, Session session)
        {
            EventType = type;
            m_session = session;
        }

        public AuditEventType EventType { get; private set; }
        public int AuditReasonId { get; set; }
        public string Comment { get; set; }
        public string Format { get; set; }

        public void ReportAuditEvent(EntryInfo entry)
        {
            m_session.Store.WriteAudit(m_session.UserName, EventType.ToString(), entry.Id, AuditReasonId, Comment, Format);
        }
    }
}

namespace Obnevio.RepositoryAccess.Data
{
    /// <summary>Relations between dynamic fields.</summary>
    public enum FormLogicRuleRelationship { IsDependentOn = 0, IsParentOf = 1 }

    /// <summary>A connection for read-only queries on the repository's tables.</summary>
    public class LfConnection : IDisposable
    {
        public LfConnection(Session session)
        {
            Session = session;
        }

        public Session Session { get; private set; }
        public bool IsOpen { get; private set; }

        public void Open()
        {
            if (!Session.IsConnected)
                throw new NoConnectionException();
            IsOpen = true;
        }

        public void Close()
        {
            IsOpen = false;
        }

        public void Dispose()
        {
            Close();
        }
    }

    /// <summary>
    /// A query "SELECT col, ... FROM table" on the tables lf.pset (templates: pset_id, pset_name, pset_color),
    /// lf.prop (fields: prop_id, prop_name, prop_type) and lf.prop_access_rights (prop_id, read_prop,
    /// create_prop, edit_prop).
    /// </summary>
    public class LfCommand : IDisposable
    {
        private static readonly Regex s_select = new Regex(@"^\s*select\s+(.+?)\s+from\s+([\w.]+)\s*;?\s*$", RegexOptions.IgnoreCase | RegexOptions.Singleline);
        private readonly string m_text;
        private readonly LfConnection m_connection;

        public LfCommand(string commandText, LfConnection connection)
        {
            m_text = commandText;
            m_connection = connection;
        }

        public LfDataReader ExecuteReader()
        {
            if (!m_connection.IsOpen)
                throw new InvalidOperationException("The connection is not open.");
            Match m = s_select.Match(m_text ?? "");
            if (!m.Success)
                throw new ObnevioRepositoryException(9084, "Only SELECT ... FROM table is understood here.");
            RepositoryStore store = m_connection.Session.Store;
            string table = m.Groups[2].Value.ToLowerInvariant();
            string[] columns;
            List<object[]> rows;
            switch (table)
            {
                case "lf.pset":
                    columns = new[] { "pset_id", "pset_name", "pset_color" };
                    rows = store.Templates.Select(t => new object[] { t.Id, t.Name, (object)t.Color ?? DBNull.Value }).ToList();
                    break;
                case "lf.prop":
                    columns = new[] { "prop_id", "prop_name", "prop_type" };
                    rows = store.Fields.Select(f => new object[] { f.Id, f.Name, (int)f.Type }).ToList();
                    break;
                case "lf.prop_access_rights":
                    columns = new[] { "prop_id", "read_prop", "create_prop", "edit_prop" };
                    rows = store.Fields.Select(f => new object[] { f.Id, 1, 0, 0 }).ToList();
                    break;
                default:
                    throw new ObnevioRepositoryException(ErrorCodes.NotFound, "Table " + table + " was not found.");
            }
            string[] wanted = m.Groups[1].Value.Split(',').Select(c => c.Trim().ToLowerInvariant()).ToArray();
            if (wanted.Length == 1 && wanted[0] == "*")
                return new LfDataReader(columns, rows);
            int[] index = wanted.Select(w =>
            {
                int i = Array.IndexOf(columns, w);
                if (i < 0)
                    throw new ObnevioRepositoryException(ErrorCodes.NotFound, "Column " + w + " was not found.");
                return i;
            }).ToArray();
            return new LfDataReader(wanted, rows.Select(r => index.Select(i => r[i]).ToArray()).ToList());
        }

        public void Dispose()
        {
        }
    }

    public class LfDataReader : IDisposable
    {
        private readonly string[] m_columns;
        private readonly List<object[]> m_rows;
        private int m_row = -1;

        internal LfDataReader(string[] columns, List<object[]> rows)
        {
            m_columns = columns;
            m_rows = rows;
        }

        public bool HasRows { get { return m_rows.Count > 0; } }
        public int FieldCount { get { return m_columns.Length; } }
        public object this[int column] { get { return m_rows[m_row][column]; } }

        public bool Read()
        {
            m_row++;
            return m_row < m_rows.Count;
        }

        public bool IsDBNull(int column)
        {
            object v = this[column];
            return v == null || v is DBNull;
        }

        public int GetInt32(int column)
        {
            return Convert.ToInt32(this[column], CultureInfo.InvariantCulture);
        }

        public string GetString(int column)
        {
            return Convert.ToString(this[column], CultureInfo.InvariantCulture);
        }

        public void Close()
        {
        }

        public void Dispose()
        {
        }
    }

    /// <summary>An external table named by a dynamic field rule.</summary>
    public class LfExternalTable
    {
        public string ObnevioName { get; private set; }

        public static LfExternalTable GetInfo(int id, Session session)
        {
            throw new ObjectNotFoundException("External table " + id + " was not found.");
        }
    }
}

namespace Obnevio.RepositoryAccess.Records
{
    public interface ICalendarCycleInfo
    {
        string Code { get; }
        string Description { get; }
    }

    public class CalendarCycleInfo : ICalendarCycleInfo
    {
        public string Code { get; internal set; }
        public string Description { get; internal set; }
    }

    public class CalendarCycleInfoReader : ObnevioObjectReader<ICalendarCycleInfo>
    {
        internal CalendarCycleInfoReader(IEnumerable<ICalendarCycleInfo> items) : base(items) { }
    }

    /// <summary>Review cycles of records management: the repositories here define none.</summary>
    public static class CalendarCycle
    {
        public static CalendarCycleInfoReader EnumAll(Session session)
        {
            if (!session.IsConnected)
                throw new NoConnectionException();
            return new CalendarCycleInfoReader(new ICalendarCycleInfo[0]);
        }
    }

    public class LocationInfo
    {
        public string Name { get; internal set; }
    }

    public class LocationInfoReader : ObnevioObjectReader<LocationInfo>
    {
        internal LocationInfoReader(IEnumerable<LocationInfo> items) : base(items) { }
    }

    /// <summary>Physical record locations: the repositories here define none.</summary>
    public static class Location
    {
        public static LocationInfoReader EnumAll(Session session)
        {
            if (!session.IsConnected)
                throw new NoConnectionException();
            return new LocationInfoReader(new LocationInfo[0]);
        }
    }
}
