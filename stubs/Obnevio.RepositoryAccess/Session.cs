// Stand-in for the repository server's SDK: sessions, accounts, trustees and their attributes.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Security.Principal;
using Obnevio.RepositoryAccess.Audit;

namespace Obnevio.RepositoryAccess
{
    public interface ISession
    {
        Guid Guid { get; }
        bool IsConnected { get; }
        bool KeepAlive { get; set; }
        DateTime LogInTimeUtc { get; }
        void Close();
    }

    public class SessionsPingedEventArgs : EventArgs
    {
        public SessionsPingedEventArgs(IDictionary<Guid, ISession> sessions)
        {
            AllKeepAliveSessions = sessions;
        }

        public IDictionary<Guid, ISession> AllKeepAliveSessions { get; private set; }
    }

    /// <summary>
    /// A user's connection to a repository. It can be serialized: a copy read back in this process
    /// stands for the same connection (and LogOut ends it).
    /// </summary>
    [Serializable]
    public class Session : ISession
    {
        private static readonly Dictionary<int, Session> s_open = new Dictionary<int, Session>();
        private static int s_lastId;
        private static System.Threading.Timer s_pingTimer;

        [NonSerialized]
        private RepositoryStore m_store;
        [NonSerialized]
        private UserRecord m_user;
        [NonSerialized]
        private SessionLocale m_locale;

        [System.Runtime.Serialization.OnDeserialized]
        private void Reattach(System.Runtime.Serialization.StreamingContext context)
        {
            Session live;
            lock (s_open)
                s_open.TryGetValue(Id, out live);
            if (live != null && live.Guid == Guid)
            {
                m_store = live.m_store;
                m_user = live.m_user;
            }
        }

        /// <summary>Raised about every minute with the open sessions that are kept alive.</summary>
        public static event EventHandler<SessionsPingedEventArgs> RASessionsPinged
        {
            add
            {
                lock (s_open)
                {
                    s_pinged += value;
                    if (s_pingTimer == null)
                        s_pingTimer = new System.Threading.Timer(_ => PingSessions(), null, 60000, 60000);
                }
            }
            remove { lock (s_open) s_pinged -= value; }
        }

        private static EventHandler<SessionsPingedEventArgs> s_pinged;

        private static void PingSessions()
        {
            EventHandler<SessionsPingedEventArgs> handler;
            Dictionary<Guid, ISession> alive;
            lock (s_open)
            {
                handler = s_pinged;
                alive = s_open.Values.Where(s => s.KeepAlive).ToDictionary(s => s.Guid, s => (ISession)s);
            }
            if (handler != null)
                handler(null, new SessionsPingedEventArgs(alive));
        }

        public Session()
        {
            Guid = Guid.NewGuid();
            Locale = CultureInfo.CurrentCulture;
        }

        public int Id { get; private set; }
        public Guid Guid { get; private set; }
        public string ApplicationName { get; set; }
        public bool AutoReconnect { get; set; }
        public bool CanShareLicense { get; set; }
        public bool IsSecure { get; set; }
        public bool KeepAlive { get; set; }
        public DateTime LogInTimeUtc { get; private set; }
        public RepositoryRegistration Repository { get; private set; }
        public CultureInfo Locale { get; set; }
        public TimeZoneInfo TimeZone { get { return GetSessionLocale().TimeZone; } }
        public string ServerVersion { get { return "10.4.0.0"; } }
        public int ServerVersionNumber { get { return 1040; } }
        public int PasswordExpirationWarningDays { get { return -1; } }
        public bool PasswordHasExpired { get { return false; } }
        public AuditClasses SuccessAuditMask { get { return AuditClasses.All; } }
        public bool IsConnected { get { return m_user != null; } }
        public bool IsAuthenticated { get { return m_user != null; } }
        public string UserName { get { return m_user == null ? null : m_user.Name; } }
        public SecurityIdentifier UserIdentity { get { return new SecurityIdentifier(User.Sid); } }

        internal RepositoryStore Store
        {
            get
            {
                if (m_store == null || m_user == null)
                    throw new NoConnectionException();
                return m_store;
            }
        }

        internal UserRecord User
        {
            get
            {
                if (m_user == null)
                    throw new NoConnectionException();
                return m_user;
            }
        }

        /// <summary>Logs in with a repository account; a wrong name or password raises error 9010.</summary>
        public void LogIn(string userName, string password, RepositoryRegistration repository)
        {
            var watch = System.Diagnostics.Stopwatch.StartNew();
            RepositoryStore store = repository.OpenStore();
            UserRecord user = store.UserByName(userName);
            if (user == null || !string.Equals(user.Password, password ?? "", StringComparison.Ordinal))
                throw new ObnevioRepositoryException(ErrorCodes.BadLogin, "Invalid user name or password.");
            Attach(store, user, repository);
            PerformanceMonitor.Report("Session.LogIn", "Session", (int)watch.ElapsedMilliseconds, this);
        }

        /// <summary>Windows authentication: the account named like the process's user, if the repository has one.</summary>
        public void LogIn(RepositoryRegistration repository)
        {
            RepositoryStore store = repository.OpenStore();
            UserRecord user = store.UserByName(Environment.UserName);
            if (user == null)
                throw new ObnevioRepositoryException(ErrorCodes.BadLogin, "Windows authentication failed for " + Environment.UserName + ".");
            Attach(store, user, repository);
        }

        /// <summary>Ticket (federated) sign-in: no identity service trusts this repository, so it is refused.</summary>
        public void LogIn(RepositoryRegistration repository, object ticket)
        {
            repository.OpenStore();
            throw new ObnevioRepositoryException(ErrorCodes.AccessDenied, "This repository accepts no sign-in tickets.");
        }

        private void Attach(RepositoryStore store, UserRecord user, RepositoryRegistration repository)
        {
            m_store = store;
            m_user = user;
            Repository = repository;
            LogInTimeUtc = DateTime.UtcNow;
            lock (s_open)
            {
                Id = ++s_lastId;
                s_open[Id] = this;
            }
        }

        /// <summary>Ends the connection (every copy of this session).</summary>
        public void Close()
        {
            m_user = null;
            lock (s_open)
            {
                Session live;
                if (s_open.TryGetValue(Id, out live) && live.Guid == Guid)
                {
                    live.m_user = null;
                    s_open.Remove(Id);
                }
            }
        }

        public void LogOut()
        {
            Close();
        }

        internal static void CloseById(int id)
        {
            Session s;
            lock (s_open)
                s_open.TryGetValue(id, out s);
            if (s != null)
                s.Close();
        }

        /// <summary>Session settings are applied as they are set; nothing is pending.</summary>
        public void Save()
        {
        }

        public void ChangePassword(string oldPassword, string newPassword)
        {
            UserRecord user = User;
            if (!string.Equals(user.Password, oldPassword ?? "", StringComparison.Ordinal))
                throw new ObnevioRepositoryException(ErrorCodes.BadLogin, "Invalid user name or password.");
            lock (m_store.Sync)
            {
                user.Password = newPassword ?? "";
                user.MustChangePassword = false;
                user.Element.SetAttributeValue("password", user.Password);
                user.Element.SetAttributeValue("mustChangePassword", null);
            }
            m_store.SaveDocument();
        }

        public bool HasAllFeatureRights(FeatureRights rights)
        {
            return (User.Features & rights) == rights;
        }

        public bool HasAllPrivileges(Privileges privileges)
        {
            return (User.Privileges & privileges) == privileges;
        }

        public SessionLocale GetSessionLocale()
        {
            return m_locale ?? (m_locale = new SessionLocale(this));
        }

        public TagInfoReader EnumAuthorizedTags()
        {
            return Tag.EnumAuthorized(this);
        }

        public ICollection<Tuple<int, AuditEventType>> GetAuditReasons()
        {
            return Store.AuditReasons.Select(r => Tuple.Create(r.Id, r.EventType)).ToList();
        }

        public WatermarkCollection GetWatermarks()
        {
            return new WatermarkCollection(Store.Watermarks);
        }
    }

    /// <summary>Formats and time zone of a session.</summary>
    public class SessionLocale
    {
        private TimeZoneInfo m_timeZone = TimeZoneInfo.Utc;

        internal SessionLocale(Session session)
        {
            Session = session;
        }

        public Session Session { get; private set; }
        public string LocaleName { get { return Session.Locale.Name; } }
        public string ShortDatePattern { get { return Session.Locale.DateTimeFormat.ShortDatePattern; } }
        public string ShortTimePattern { get { return Session.Locale.DateTimeFormat.ShortTimePattern; } }
        internal TimeZoneInfo TimeZone { get { return m_timeZone; } }

        public string TimeZoneId
        {
            get { return m_timeZone.Id; }
            set
            {
                try { m_timeZone = TimeZoneInfo.FindSystemTimeZoneById(value); }
                catch (TimeZoneNotFoundException) { m_timeZone = TimeZoneInfo.Utc; }
                catch (InvalidTimeZoneException) { m_timeZone = TimeZoneInfo.Utc; }
            }
        }

        public void Save()
        {
        }

        public DateTime ToLocalTime(DateTime time)
        {
            DateTime utc = time.Kind == DateTimeKind.Local ? time.ToUniversalTime() : DateTime.SpecifyKind(time, DateTimeKind.Utc);
            return TimeZoneInfo.ConvertTimeFromUtc(utc, m_timeZone);
        }

        public string Format(object value, LocaleFormat format)
        {
            if (value == null)
                return "";
            CultureInfo ci = Session.Locale;
            if (value is DateTime)
            {
                DateTime d = (DateTime)value;
                switch (format)
                {
                    case LocaleFormat.LongDate: return d.ToString("D", ci);
                    case LocaleFormat.ShortDateTime: return d.ToString("g", ci);
                    case LocaleFormat.LongDateTime: return d.ToString("F", ci);
                    case LocaleFormat.ShortTime: return d.ToString("t", ci);
                    case LocaleFormat.LongTime: return d.ToString("T", ci);
                    case LocaleFormat.ShortDate: return d.ToString("d", ci);
                    default: return d.TimeOfDay == TimeSpan.Zero ? d.ToString("d", ci) : d.ToString("g", ci);
                }
            }
            if (value is IConvertible && !(value is string))
            {
                decimal n = Convert.ToDecimal(value, CultureInfo.InvariantCulture);
                switch (format)
                {
                    case LocaleFormat.IntNumber: case LocaleFormat.LongInteger: return n.ToString("N0", ci);
                    case LocaleFormat.IntNumberLeadingZeros: return n.ToString("0", ci);
                    case LocaleFormat.TwoDecimalsNumber: return n.ToString("N2", ci);
                    case LocaleFormat.TwoDecimalsNumberLeadingZeros: return n.ToString("0.00", ci);
                    case LocaleFormat.FourDecimalsNumber: return n.ToString("N4", ci);
                    case LocaleFormat.FourDecimalsNumberLeadingZeros: return n.ToString("0.0000", ci);
                    case LocaleFormat.Percent: return (n / 100m).ToString("P", ci);
                    case LocaleFormat.Scientific: return ((double)n).ToString("E", ci);
                    case LocaleFormat.Currency: return n.ToString("C", ci);
                    default: return n.ToString(ci);
                }
            }
            return Convert.ToString(value, ci);
        }

        public string FormatCustom(object value, string pattern)
        {
            IFormattable f = value as IFormattable;
            return f != null ? f.ToString(pattern, Session.Locale) : Convert.ToString(value, Session.Locale);
        }

        public string FormatCurrency(object value, string currencyCode)
        {
            decimal n = Convert.ToDecimal(value, CultureInfo.InvariantCulture);
            string text = n.ToString("N2", Session.Locale);
            return string.IsNullOrEmpty(currencyCode) ? n.ToString("C", Session.Locale) : currencyCode + " " + text;
        }
    }

    public class AccountReference
    {
        private readonly SecurityIdentifier m_sid;
        private readonly Session m_session;

        public AccountReference(SecurityIdentifier sid, Session session)
        {
            m_sid = sid;
            m_session = session;
        }

        internal AccountReference(UserRecord user, Session session)
        {
            m_sid = new SecurityIdentifier(user.Sid);
            m_session = session;
        }

        public string AccountName
        {
            get
            {
                UserRecord user = m_session.Store.UserBySid(m_sid.Value);
                if (user == null)
                    throw new ObnevioRepositoryException(ErrorCodes.SidNotFound, "No account has the security identifier " + m_sid.Value + ".");
                return user.Name;
            }
        }

        public SecurityIdentifier ToSecurityIdentifier()
        {
            return m_sid;
        }

        public SecurityIdentifier ToSid()
        {
            return m_sid;
        }

        public override string ToString()
        {
            return AccountName;
        }
    }

    public class UserInfo : TrusteeInfo
    {
        internal UserInfo(UserRecord user, Session session) : base(user, session) { }

        public bool MustChangePassword { get { return Record.MustChangePassword; } }
        public bool CanChangePassword { get { return true; } }
    }

    public static class Account
    {
        public static TrusteeInfo GetInfo(SecurityIdentifier sid, Session session)
        {
            return Trustee.GetInfo(sid, session);
        }

        public static TrusteeInfo GetInfo(string name, Session session)
        {
            return Trustee.GetInfo(name, session);
        }
    }

    public class TrusteeInfo
    {
        internal readonly UserRecord Record;

        internal TrusteeInfo(UserRecord user, Session session)
        {
            Record = user;
            Session = session;
        }

        public Session Session { get; private set; }
        public string Name { get { return Record.Name; } }
        public SecurityIdentifier Sid { get { return new SecurityIdentifier(Record.Sid); } }
        public TrusteeType TrusteeType { get { return Record.IsGroup ? TrusteeType.Group : TrusteeType.User; } }
        public bool IsConnected { get { return Session.IsConnected; } }

        /// <summary>True when the session's user may not change this trustee's attributes.</summary>
        public bool ReadOnlyAccess
        {
            get { return !string.Equals(Record.Sid, Session.User.Sid, StringComparison.OrdinalIgnoreCase) && !Session.HasAllPrivileges(Privileges.UserManagement); }
        }

        public TrusteeAttributeCollection GetAttributes()
        {
            return new TrusteeAttributeCollection(Record.Sid, null, Session);
        }
    }

    public static class Trustee
    {
        public static TrusteeInfo GetInfo(SecurityIdentifier sid, Session session)
        {
            UserRecord user = session.Store.UserBySid(sid.Value);
            if (user == null)
                throw new ObnevioRepositoryException(ErrorCodes.SidNotFound, "No trustee has the security identifier " + sid.Value + ".");
            return user.IsGroup ? new TrusteeInfo(user, session) : new UserInfo(user, session);
        }

        public static TrusteeInfo GetInfo(string name, Session session)
        {
            UserRecord user = session.Store.Users.FirstOrDefault(u => string.Equals(u.Name, name, StringComparison.OrdinalIgnoreCase));
            if (user == null)
                throw new ObnevioRepositoryException(ErrorCodes.AccountNotFound, "No trustee is named " + name + ".");
            return user.IsGroup ? new TrusteeInfo(user, session) : new UserInfo(user, session);
        }

        public static TrusteeAttributeCollection GetAttributes(SecurityIdentifier sid, Session session)
        {
            return GetAttributes(sid, null, session);
        }

        /// <summary>The attributes of a trustee whose names start with the prefix (all when it is empty).</summary>
        public static TrusteeAttributeCollection GetAttributes(SecurityIdentifier sid, string prefix, Session session)
        {
            GetInfo(sid, session);
            return new TrusteeAttributeCollection(sid.Value, prefix, session);
        }
    }

    /// <summary>Named string attributes of a trustee (users' preferences); Save writes the changes.</summary>
    public class TrusteeAttributeCollection : IEnumerable<KeyValuePair<string, string>>
    {
        private readonly string m_sid;
        private readonly Dictionary<string, string> m_values;
        private readonly Dictionary<string, string> m_changed = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        private readonly HashSet<string> m_removed = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

        internal TrusteeAttributeCollection(string sid, string prefix, Session session)
        {
            m_sid = sid;
            Session = session;
            m_values = session.Store.ReadAttributes(sid);
            if (!string.IsNullOrEmpty(prefix))
                foreach (string key in m_values.Keys.Where(k => !k.StartsWith(prefix, StringComparison.OrdinalIgnoreCase)).ToList())
                    m_values.Remove(key);
        }

        public Session Session { get; private set; }
        public bool IsModified { get { return m_changed.Count > 0 || m_removed.Count > 0; } }
        public int Count { get { return m_values.Count; } }
        public ICollection<string> Keys { get { return m_values.Keys.ToList(); } }

        public string this[string name]
        {
            get
            {
                string v;
                return m_values.TryGetValue(name, out v) ? v : null;
            }
            set
            {
                m_values[name] = value;
                m_changed[name] = value;
                m_removed.Remove(name);
            }
        }

        public bool ContainsKey(string name)
        {
            return m_values.ContainsKey(name);
        }

        public void Add(string name, string value)
        {
            this[name] = value;
        }

        public bool Remove(string name)
        {
            m_changed.Remove(name);
            m_removed.Add(name);
            return m_values.Remove(name);
        }

        public void Save()
        {
            if (!IsModified)
                return;
            Session.Store.WriteAttributes(m_sid, m_changed, m_removed);
            m_changed.Clear();
            m_removed.Clear();
        }

        public IEnumerator<KeyValuePair<string, string>> GetEnumerator()
        {
            return m_values.ToList().GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }
}
