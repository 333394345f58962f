// Stand-in for the repository server's SDK: servers, repository registrations and errors.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Obnevio.RepositoryAccess
{
    /// <summary>
    /// A repository server. Only this machine's server is served (localhost, 127.0.0.1 or the machine name);
    /// its repositories are the folders of RepositoryStore.DataFolder that hold a repository.xml.
    /// </summary>
    [Serializable]
    public class Server
    {
        private static readonly string[] s_features = { "Watermark", "Audit Trail" };

        public Server(string name) : this(name, 80, false) { }

        public Server(string name, int port, bool useTls)
        {
            Name = name;
            Port = port;
            IsConnectionSecure = useTls;
        }

        public string Name { get; private set; }
        public int Port { get; private set; }
        public bool IsConnectionSecure { get; set; }
        public bool FallBackToWmi { get; set; }
        public string Version { get { return "10.4.0.0"; } }
        public string Serial { get { return "LOCAL-" + (Name ?? "").ToUpperInvariant(); } }
        public ICollection<string> Features { get { return s_features; } }

        /// <summary>Checks that the server can be reached.</summary>
        public void Refresh()
        {
            RepositoryStore.RepositoryNames(Name);
        }

        public RepositoryRegistrationCollection GetRepositories()
        {
            return new RepositoryRegistrationCollection(RepositoryStore.RepositoryNames(Name).Select(n => new RepositoryRegistration(this, n)));
        }

        /// <summary>Every repository registered on this machine.</summary>
        public static RepositoryRegistrationCollection GetAllRepositories()
        {
            return new Server("localhost").GetRepositories();
        }

        public void TerminateSession(int sessionId)
        {
            Session.CloseById(sessionId);
        }
    }

    [Serializable]
    public class RepositoryRegistration
    {
        private Server m_server;

        public RepositoryRegistration(string serverName, string repositoryName) : this(new Server(serverName), repositoryName) { }

        public RepositoryRegistration(Server server, string repositoryName)
        {
            m_server = server;
            Name = repositoryName;
            Port = server.Port;
            SecurePort = 443;
            UseTls = server.IsConnectionSecure;
        }

        public string Name { get; private set; }
        public string ServerName { get { return m_server.Name; } }
        public int Port { get; set; }
        public int SecurePort { get; set; }
        public bool UseTls { get; set; }

        public Server GetServer()
        {
            return m_server;
        }

        internal RepositoryStore OpenStore()
        {
            return RepositoryStore.Open(ServerName, Name);
        }

        public override string ToString()
        {
            return ServerName + ":" + Name;
        }
    }

    public class RepositoryRegistrationCollection : IEnumerable<RepositoryRegistration>
    {
        private readonly List<RepositoryRegistration> m_items;

        internal RepositoryRegistrationCollection(IEnumerable<RepositoryRegistration> items)
        {
            m_items = items.ToList();
        }

        public int Count { get { return m_items.Count; } }
        public RepositoryRegistration this[int index] { get { return m_items[index]; } }
        public IEnumerator<RepositoryRegistration> GetEnumerator() { return m_items.GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return m_items.GetEnumerator(); }
    }

    /// <summary>Names of the public (anonymous) repository account.</summary>
    public static class PublicRepository
    {
        public const string PublicUserName = "$public";
    }

    /// <summary>An error reported by the repository; ErrorCode is the server's error number.</summary>
    public class ObnevioRepositoryException : Exception
    {
        public ObnevioRepositoryException(int errorCode) : this(errorCode, DefaultMessage(errorCode)) { }

        public ObnevioRepositoryException(int errorCode, string message) : base(message)
        {
            ErrorCode = errorCode;
        }

        public ObnevioRepositoryException(string message) : this(9000, message) { }

        public ObnevioRepositoryException(LfRaError error) : this((int)error) { }

        public int ErrorCode { get; private set; }

        /// <summary>True when the error means the session is no longer connected.</summary>
        public bool IsDisconnected()
        {
            return ErrorCode == ErrorCodes.NotConnected || ErrorCode == ErrorCodes.ServerUnreachable;
        }

        private static string DefaultMessage(int errorCode)
        {
            switch (errorCode)
            {
                case ErrorCodes.NotFound: return "The object was not found.";
                case ErrorCodes.BadLogin: return "Invalid user name or password.";
                case ErrorCodes.AccessDenied: return "Access denied.";
                case ErrorCodes.NotConnected: return "The session is not connected.";
                case ErrorCodes.InvalidSearch: return "The search expression is invalid.";
                default: return "Repository error " + errorCode + ".";
            }
        }
    }

    public class NoConnectionException : ObnevioRepositoryException
    {
        public NoConnectionException() : base(ErrorCodes.NotConnected) { }
    }

    public class ObjectNotFoundException : ObnevioRepositoryException
    {
        public ObjectNotFoundException() : base(ErrorCodes.NotFound) { }

        public ObjectNotFoundException(string message) : base(ErrorCodes.NotFound, message) { }
    }

    /// <summary>The error numbers the callers test.</summary>
    internal static class ErrorCodes
    {
        internal const int NotFound = 9001;
        internal const int BadLogin = 9010;
        internal const int AccessDenied = 9013;
        internal const int InvalidObjectName = 9019;
        internal const int ServerUnreachable = 9500;
        internal const int PasswordChangeForbidden = 9074;
        internal const int InvalidSearch = 9084;
        internal const int NoHitsForEntry = 9245;
        internal const int NotConnected = 790;
        internal const int AccountNotFound = 9048;
        internal const int SidNotFound = 9012;
    }
}
