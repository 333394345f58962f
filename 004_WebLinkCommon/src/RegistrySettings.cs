using System;
using System.Linq;
using Microsoft.Win32;

namespace WebLinkCommon
{
    /// <summary>
    /// The product's machine settings in the registry (HKLM\SOFTWARE\Obnevio\Obnevio WebLink):
    /// the install folder and the repository servers that must be reached over TLS.
    /// </summary>
    public class RegistrySettings : IDisposable
    {
        private const string PROGRAM_KEY = @"SOFTWARE\" +
            "Obnevio\\" +
            "Obnevio WebLink";

        private const string INSTALL_PATH_VALUE = "InstallPath";
        private const string USE_SECURE_CONNECTION_VALUE = "UseSecureConnection";

        private RegistryKey m_key;

        public RegistrySettings()
        {
            // A missing key leaves m_key null: every setting then reads as not set.
            m_key = Registry.LocalMachine.OpenSubKey(PROGRAM_KEY, false);
        }

        /// <summary>
        /// The install folder; throws when the registry does not name one.
        /// </summary>
        public string InstallPath
        {
            get
            {
                string path = (m_key == null) ? null : m_key.GetValue(INSTALL_PATH_VALUE) as string;
                if (string.IsNullOrEmpty(path))
                {
                    throw new InvalidOperationException("The registry names no install path under HKLM\\" + PROGRAM_KEY);
                }
                return path;
            }
        }

        /// <summary>
        /// Whether the repository server must be reached over TLS. The UseSecureConnection value
        /// is either a number (non-zero: every server) or a list of server names (compared without
        /// case and without a ":port" suffix).
        /// </summary>
        public bool UseSecureConnection(string serverName)
        {
            if (m_key == null)
            {
                return false;
            }
            object value = m_key.GetValue(USE_SECURE_CONNECTION_VALUE);
            if (value is int)
            {
                return (int)value != 0;
            }

            string[] servers = value as string[];
            if (servers == null && value is string)
            {
                servers = ((string)value).Split(new char[] { ',', ';' }, StringSplitOptions.RemoveEmptyEntries);
            }
            if (servers == null || string.IsNullOrEmpty(serverName))
            {
                return false;
            }
            string name = StripPort(serverName);
            return servers.Any(s => string.Equals(StripPort(s.Trim()), name, StringComparison.OrdinalIgnoreCase));
        }

        private static string StripPort(string serverName)
        {
            int colon = serverName.IndexOf(':');
            return colon > 0 ? serverName.Substring(0, colon) : serverName;
        }

        public void Dispose()
        {
            if (m_key != null)
            {
                m_key.Dispose();
                m_key = null;
            }
        }
    }
}
