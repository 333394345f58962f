/*
 * Times operations and logs those that reach a cutoff of 100 ms in cloud mode or 200 ms otherwise.
 * A process-wide flag, set by EnablePerformanceMonitor and cleared by ShutdownPerformanceMonitor,
 * gates the wrappers: when it is off, GetPerformanceWrapper returns null and wrappers record
 * nothing. Timings come from two sources: events raised by the storage and repository libraries,
 * which Enable subscribes to, and PerformanceWrapper or CallTimer objects disposed around local
 * code. Each source becomes a PerformanceWarning, and AddWarningEvent formats it, with any
 * OperationContext details, into an error log entry.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Diagnostics;

using Obnevio.RepositoryAccess;
using Obnevio.WebAccess.WebStorage;
using Obnevio.WebAccess;
using System.Threading;
using WLConfigUtility;
using Obnevio.WebAccess.Presentation;

namespace WebLinkControls.Performance
{
    public class PerformanceMonitor
    {
        /// <summary>
        /// Read by each wrapper both when it is created and when it is disposed, so turning
        /// monitoring off mid-operation drops that operation's report.
        /// </summary>
        private static bool monitorPerformance = false;

        private class WarningCutoffConfig
        {
            public int elapsedMilliseconds;
            public string operationType;
            public string operationName;
        }

        static List<WarningCutoffConfig> warningCutoffs = new List<WarningCutoffConfig>();
        static DateTime loadedCutoffs = DateTime.MinValue;

        static public void InitializePerformanceMonitor()
        {
            // Exceptions are logged as critical and not rethrown, so a failed call leaves the
            // monitor in whatever state it had reached.
            try
            {
		        if (WLConfigHelper.CloudMode)
		        {
			        EnablePerformanceMonitor();
		        }
                else
		        {
			        ShutdownPerformanceMonitor();
		        }
	        }
	        catch (System.Exception e)
	        {
        		Logger.WriteLogEntry(e, WLLogLevel.Critical);
	        }
        }

        static public void EnablePerformanceMonitor()
        {
            // Returning early keeps a second call from subscribing the handlers again while
            // already enabled.
            if (monitorPerformance)
            {
                return;
            }

            StorageEvents.OnPerformanceEvent += new Action<PerformanceEvent>(WebStorage_PerformanceEvent);
            Obnevio.RepositoryAccess.PerformanceMonitor.PerformanceEvent += new Obnevio.RepositoryAccess.PerformanceMonitor.PerformanceEventHandler(PerformanceMonitor_PerformanceEvent);

	        Obnevio.RepositoryAccess.PerformanceMonitor.InitializePerformanceMonitor();
            

            // The flag is set last, so if subscribing or starting throws, it stays false and a
            // later call runs the whole sequence again.
            monitorPerformance = true;
        }

        static void WebStorage_PerformanceEvent(PerformanceEvent evt)
        {
            try
            {
				// A slow storage event is logged here in its own format, and AddWarningEvent below
				// applies the same cutoff and logs it again in the shared format.
				int WarningCutoff = LookupWarningCutoff();
                if (evt.elapsedTime < WarningCutoff)
                {
                    return;
                }
				
                string message = string.Format("{0} {1} took {2} ms", evt.operationName, evt.operationType, evt.elapsedTime);
			    Logger.WriteLogEntry(message, WLLogLevel.Error);
            }
            catch (Exception e)
            {
				Logger.WriteLogEntry(e, WLLogLevel.Warning);
            }
            // Outside the try, so it runs even when the check or logging above threw.
            AddWarningEvent(new PerformanceWarning(evt));
        }

        static void PerformanceMonitor_PerformanceEvent(Obnevio.RepositoryAccess.PerformanceMonitor.PerformanceEventArgs evt)
        {
            AddWarningEvent(new PerformanceWarning(evt));
        }

        static public bool MonitoringEnabled()
        {
            return monitorPerformance;
        }

        static public void ShutdownPerformanceMonitor()
        {
            monitorPerformance = false;
            Obnevio.RepositoryAccess.PerformanceMonitor.ShutdownPerformanceMonitor();
        }

        static public PerformanceWrapper GetPerformanceWrapper(string operationType, string operationName, OperationContext context = null)
        {
            // Callers get null when monitoring is off, which a C# using statement accepts, so code
            // can wrap work without checking the flag.
            if (monitorPerformance)
            {
                return new PerformanceWrapper(operationType, operationName, context);
            }

            return null;
        }

        static public string GetCallerFriendlyName(string callerPath, string callerName)
        {
            // Keeps only the file name minus its last extension: path
            // "C:\src\Pages\Browse.aspx.cs" with member "Load" gives "Browse.aspx.Load"; a path
            // with no backslash, or whose last dot comes before the last backslash, is kept whole.
            int bslocation = callerPath.LastIndexOf('\\');
            int dotlocation = callerPath.LastIndexOf('.');
            if (bslocation >= 0 && dotlocation > bslocation)
            {
                callerPath = callerPath.Substring(bslocation + 1, dotlocation - (bslocation + 1));
            }
            
            return string.Format("{0}.{1}", callerPath, callerName);
        }

        // warning cutoff in milliseconds
        internal static int LookupWarningCutoff()
        {
		if (WLConfigHelper.CloudMode)
		{
			return 100;
		}
            return 200;
        }
        
        internal static void AddWarningEvent(PerformanceWarning warningInfo)
        {
			int WarningCutoff = LookupWarningCutoff();
            // A cutoff of -1 switches these warnings off entirely.
            if (WarningCutoff == -1)
            {
                return;
            }

            // Reaching the cutoff counts as slow: with a 200 ms cutoff, 200 is logged and 199 is
            // not.
            if (warningInfo.elapsedTime < WarningCutoff)
            {
                return;
            }

            string operationNameFormatted = warningInfo.operationType;
            if (!string.IsNullOrEmpty(warningInfo.operationName))
            {
                // Example: type "Browse.aspx.Load" and name "folder" give "Browse.aspx.Load
                // (folder) took 250ms".
                operationNameFormatted = string.Format("{0} ({1})", warningInfo.operationType, warningInfo.operationName);
            }

            string message = string.Format("{0} took {1}ms", operationNameFormatted, warningInfo.elapsedTime);

            if (warningInfo.operationContext != null)
            {
                string additionalInfo = warningInfo.operationContext.ToFriendlyString();
                if (!string.IsNullOrEmpty(additionalInfo))
                {
                    // Context details, when any are set, are appended after a period and a
                    // newline.
                    message += ".\nAdditional Information: " + additionalInfo;
                }
            }

		Logger.WriteLogEntry(message, WLLogLevel.Error);
	    }

        
    }

    /// <summary>
    /// Plain record of one timed operation; its public fields are filled by the three constructors
    /// and read by AddWarningEvent.
    /// </summary>
    public class PerformanceWarning
    {
        public string operationType;
        public string operationName;

        public int elapsedTime;
        public int threadId;
        public DateTime timestamp;

        public OperationContext operationContext;

        public PerformanceWarning(string _operationType, string _operationName, DateTime _operationBegan, int _elapsedTime, OperationContext _operationContext)
        {
            if (_operationType != null)
            {
                this.operationType = _operationType;
            }

            if (_operationName != null)
            {
                this.operationName = _operationName;
            }

            this.timestamp = _operationBegan;
            this.elapsedTime = _elapsedTime;
            // Taken from the thread running the constructor, which for a wrapper is the thread
            // calling Dispose.
            this.threadId = Thread.CurrentThread.ManagedThreadId;
            this.operationContext = _operationContext;
        }

        public PerformanceWarning(PerformanceEvent evt)
        {
            // A null event yields default fields with an elapsed time of 0, which AddWarningEvent
            // drops as below either cutoff.
            if (evt == null)
            {
                return;
            }

            if (evt.operationType != null)
            {
                this.operationType = evt.operationType;
            }

            if (evt.operationName != null)
            {
                this.operationName = evt.operationName;
            }

            this.elapsedTime = evt.elapsedTime;
            this.threadId = evt.threadId;
            this.timestamp = evt.timestamp;
            // An empty context is always created here, so AddWarningEvent calls ToFriendlyString
            // even when no detail was set and then appends nothing, because the result is empty.
            this.operationContext = new OperationContext();

            if(!string.IsNullOrEmpty(evt.sessionID))
            {
                this.operationContext.SessionID = evt.sessionID;
            }

            if(evt.message != null)
            {
                this.operationContext.ExtendedInfo = evt.message;
            }
        }

        public PerformanceWarning(Obnevio.RepositoryAccess.PerformanceMonitor.PerformanceEventArgs evt)
        {
            this.operationType = evt.OperationType;
            this.operationName = evt.OperationName;
            this.elapsedTime = evt.ElapsedTime;
            this.threadId = evt.ThreadId;
            this.timestamp = evt.Timestamp;
            // The repository, user and request text go into the context so they appear in the
            // logged message.
            this.operationContext = new OperationContext();

            if (evt.Repository != null)
            {
                this.operationContext.RepositoryName = evt.Repository;
            }

            if (evt.UserName != null)
            {
                this.operationContext.Username = evt.UserName;
            }

            if (evt.Request != null)
            {
                this.operationContext.ExtendedInfo = evt.Request;
            }
        }
    }

    /// <summary>
    /// Times the body of a using statement; the C# caller-info attributes fill callerPath and
    /// callerName at each call site, so the logged operation type names the calling file and
    /// member.
    /// </summary>
    public class CallTimer : IDisposable
    {
        private string m_name;
        private PerformanceWrapper m_perfWrapper;

        public CallTimer(string name = "", [System.Runtime.CompilerServices.CallerFilePath]string callerPath = "", [System.Runtime.CompilerServices.CallerMemberName] string callerName = "")
        {
            OperationContext ctx = new OperationContext();
            m_perfWrapper = PerformanceMonitor.GetPerformanceWrapper(PerformanceMonitor.GetCallerFriendlyName(callerPath, callerName), name, ctx);
            this.m_name = name;
        }

        public void Dispose()
        {
            if (m_perfWrapper != null)
            {
                m_perfWrapper.Dispose();
            }
        }
    }

    /// <summary>
    /// Measures from construction to the first Dispose and reports through AddWarningEvent; whether
    /// it measures at all is settled by the monitoring flag at construction.
    /// </summary>
    public class PerformanceWrapper : IDisposable
    {
        Stopwatch operationStopwatch;
        DateTime operationBegan;
        string operationType;
        string operationName;
        public OperationContext context;

        bool disposed = false;

        internal PerformanceWrapper(string _operationType, string _operationName, OperationContext _context = null)
        {
            if (PerformanceMonitor.MonitoringEnabled())
            {
                this.operationStopwatch = new System.Diagnostics.Stopwatch();
                this.operationBegan = DateTime.Now;
                this.operationStopwatch.Start();
                this.operationType = _operationType;
                this.operationName = _operationName;
                this.context = _context;
            }
        }

        public void Dispose()
        {
            // Reports once at most, and only if monitoring was on at creation, so the stopwatch
            // exists, and is still on now.
            if (!disposed && PerformanceMonitor.MonitoringEnabled() && operationStopwatch != null)
            {
                // Elapsed milliseconds are truncated to int.
                int elapsed = (int)operationStopwatch.ElapsedMilliseconds;

                PerformanceMonitor.AddWarningEvent(new PerformanceWarning(operationType, operationName, operationBegan, elapsed, context));
            }

            // Set even when nothing was reported, so a later Dispose never reports.
            disposed = true;
        }
    }

    /// <summary>
    /// Fields default to empty strings, and ToFriendlyString skips any empty field.
    /// </summary>
    public class OperationContext
    {
        public string RepositoryName = "";
        public string Username = "";
        public string SessionID = "";
        public string ExtendedInfo = "";

        public string ToFriendlyString()
        {
            List<string> info = new List<string>();
            if (!string.IsNullOrEmpty(RepositoryName))
            {
                info.Add(string.Format("Repository: {0}", RepositoryName));
            }

            if (!string.IsNullOrEmpty(Username))
            {
                string displayUsername = Username;
                int domainSeparatorIndex = displayUsername.IndexOf('@');
                if (domainSeparatorIndex > 0)
                {
                    // just show the username without the domain
                    displayUsername = displayUsername.Substring(0, domainSeparatorIndex);
                }

                info.Add(string.Format("Username: {0}", displayUsername));
            }

            if (!string.IsNullOrEmpty(SessionID))
            {
                info.Add(string.Format("SessionID: {0}", PersistentBase.SafeSessionId(SessionID)));
            }

            if (!string.IsNullOrEmpty(ExtendedInfo))
            {
                info.Add(string.Format("ExtendedInfo: {0}", ExtendedInfo));
            }

            if (info.Count == 0)
            {
                return "";
            }

            return string.Join(", ", info);
        }
    }
}
