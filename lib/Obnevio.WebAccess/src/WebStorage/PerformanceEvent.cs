using System;

namespace Obnevio.WebAccess.WebStorage
{
    /// <summary>
    /// One timed storage operation.
    /// </summary>
    public class PerformanceEvent
    {
        public string operationType;
        public string operationName;
        public int elapsedTime;
        public int threadId;
        public DateTime timestamp;
        public string sessionID;
        public string message;
    }

    /// <summary>
    /// Events of the web storage: OnPerformanceEvent is raised after each read or write of the
    /// persistent store, with its duration in milliseconds.
    /// </summary>
    public static class StorageEvents
    {
        public static event Action<PerformanceEvent> OnPerformanceEvent;

        internal static void RaisePerformanceEvent(string operationType, string operationName, string sessionId, DateTime began, int elapsedMs, string message)
        {
            Action<PerformanceEvent> handler = OnPerformanceEvent;
            if (handler == null)
            {
                return;
            }
            handler(new PerformanceEvent
            {
                operationType = operationType,
                operationName = operationName,
                elapsedTime = elapsedMs,
                threadId = System.Threading.Thread.CurrentThread.ManagedThreadId,
                timestamp = began,
                sessionID = sessionId,
                message = message
            });
        }
    }
}
