using System;
using System.IO;
using System.Text;

namespace WLConfigUtility
{
    /// <summary>
    /// Writes log entries to a log file in the install folder (Logs/&lt;SourceName&gt;.log). An
    /// entry is written when it is at least as severe as the LogLevel of the current virtual
    /// directory in the local configuration (Error when there is none), the level
    /// LoginInterface.GetLogLevel gives.
    /// </summary>
    public static class Logger
    {
        public const string WEBLINK_SOURCE_NAME = "WebLink";
        public const string DESIGNER_SOURCE_NAME = "WebLinkDesigner";

        private static readonly object m_lock = new object();
        // one name per level value (the enum has several spellings for each)
        private static readonly string[] s_levelNames = { "Critical", "Error", "Warning", "Info", "Debug", "Trace" };

        [ThreadStatic]
        private static bool t_readingLevel;

        public static string SourceName = WEBLINK_SOURCE_NAME;

        public static string LogFilePath
        {
            get { return Path.Combine(Path.Combine(InstallDir.Path, "Logs"), SourceName + ".log"); }
        }

        public static void WriteLogEntry(string message, WLLogLevel level)
        {
            if (level > ConfiguredLevel())
            {
                return;
            }
            StringBuilder entry = new StringBuilder();
            entry.AppendFormat("{0:yyyy-MM-dd HH:mm:ss.fff} [{1}] {2}", DateTime.Now, s_levelNames[(int)level], message);
            entry.AppendLine();
            try
            {
                lock (m_lock)
                {
                    string file = LogFilePath;
                    Directory.CreateDirectory(Path.GetDirectoryName(file));
                    File.AppendAllText(file, entry.ToString());
                }
            }
            catch (Exception)
            {
                // logging never breaks the caller
            }
        }

        private static WLLogLevel ConfiguredLevel()
        {
            // reading the configuration may log; those entries are judged against Error
            if (t_readingLevel)
            {
                return WLLogLevel.Error;
            }
            t_readingLevel = true;
            try
            {
                WLVirtualDirectory vdir;
                if (ConfigurationData.LocalConfiguration.TryGetWLVirtualDirectory(WLConfigHelper.GetVirtualDirectoryName(), out vdir)
                    && Enum.IsDefined(typeof(WLLogLevel), vdir.LogLevel))
                {
                    return (WLLogLevel)vdir.LogLevel;
                }
            }
            catch (Exception)
            {
            }
            finally
            {
                t_readingLevel = false;
            }
            return WLLogLevel.Error;
        }

        public static void WriteLogEntry(Exception ex, WLLogLevel level)
        {
            if (ex == null)
            {
                return;
            }
            WriteLogEntry(ex.GetType().FullName + ": " + ex.Message + Environment.NewLine + ex.StackTrace, level);
        }
    }
}
