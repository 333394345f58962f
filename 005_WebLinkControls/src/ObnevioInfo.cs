/*
 * Holds the connection and audit settings for one repository. It is filled either through an
 * object initializer, as GetRepositoryInfo does from metadata service data, or through a chain of
 * constructors in which each longer overload calls the next shorter one and then sets its own
 * extra fields. The copy constructor and Clone copy fields one by one into a new instance.
 */
using System;

namespace WebLinkControls
{
    [Serializable]
    public class ObnevioInfo
    {
        /// <summary>
        /// GetRepositoryInfo sets this to the LFS hostname from the metadata reply.
        /// </summary>
        public String ServerName;
        public String RepositoryName;
        public String UserName;
        public String Password;
        public Boolean UseSSL;
        /// <summary>
        /// GenerateCloudTicketRequestSettings passes this on as the AccountId.
        /// </summary>
        public String CustomerID;
        public String AcsSharedSecret;
        //Local or OD load balancer address:
        public String Guid;
        public String AuditDBServer;
        public String AuditDBName;
        //Set true for developer server, false for Enteprise Server.
        //Enterprise Servers may still register as audit log sources, but will not be marked as such by default.
        public Boolean IsAuditLogSource;
        public Boolean IsDefault;


        /// <summary>
        /// Leaves every field null or false; needed by the object initializers in Clone and
        /// GetRepositoryInfo.
        /// </summary>
        public ObnevioInfo()
        {
        }


        /// <summary>
        /// The isSource argument is stored in IsAuditLogSource, and every chained constructor
        /// passes it through.
        /// </summary>
        public ObnevioInfo(String server, String repos, String user, String pw, Boolean useSSL, Boolean isSource)
        {
            // Base of the chain: every longer overload reaches this first, so their own
            // assignments run after these.
            ServerName = server;
            RepositoryName = repos;
            UserName = user;
            Password = pw;
            UseSSL = useSSL;
            IsAuditLogSource = isSource;
        }

        public ObnevioInfo(String server, String repos, String user, String pw, String guid, Boolean useSSL, Boolean isSource)
            : this(server, repos, user, pw, useSSL, isSource)
        {
            Guid = guid;
        }

        /// <summary>
        /// Parameter order puts auditDBName before auditDBServer, the reverse of the field
        /// declarations.
        /// </summary>
        public ObnevioInfo(String server, String repos, String user, String pw, String guid,
                              String auditDBName, String auditDBServer, Boolean useSSL, Boolean isSource)
            : this(server, repos, user, pw, guid, useSSL, isSource)
        {
            AuditDBName = auditDBName;
            AuditDBServer = auditDBServer;
        }

        /// <summary>
        /// CustomerID and AcsSharedSecret are set last, after the whole chain has run.
        /// </summary>
        public ObnevioInfo(String server, String repos, String user, String pw, String guid,
                              String auditDBName, String auditDBServer, Boolean useSSL, Boolean isSource,
                              String customerID, String sharedSecret)
            : this(server, repos, user, pw, guid, auditDBName, auditDBServer, useSSL, isSource)
        {
            CustomerID = customerID;
            AcsSharedSecret = sharedSecret;
        }

        // Clone constructor
        public ObnevioInfo(ObnevioInfo originInfo)
        {
            // A null originInfo throws NullReferenceException at this first read.
            ServerName = originInfo.ServerName;
            RepositoryName = originInfo.RepositoryName;
            UserName = originInfo.UserName;
            Password = originInfo.Password;
            UseSSL = originInfo.UseSSL;
            CustomerID = originInfo.CustomerID;
            AcsSharedSecret = originInfo.AcsSharedSecret;
            Guid = originInfo.Guid;
            AuditDBName = originInfo.AuditDBName;
            AuditDBServer = originInfo.AuditDBServer;
            IsAuditLogSource = originInfo.IsAuditLogSource;
        }

        public ObnevioInfo Clone()
        {
            // Copies the same fields as the copy constructor, via the parameterless constructor
            // and an initializer.
            ObnevioInfo newInfo = new ObnevioInfo
            {
                ServerName = ServerName,
                RepositoryName = RepositoryName,
                UserName = UserName,
                Password = Password,
                UseSSL = UseSSL,
                CustomerID = CustomerID,
                AcsSharedSecret = AcsSharedSecret,
                Guid = Guid,
                AuditDBName = AuditDBName,
                AuditDBServer = AuditDBServer,
                IsAuditLogSource = IsAuditLogSource
            };

            return newInfo;
        }
    }
}
