// Stand-in for the usage-reporting client's UesDataType: the log event arguments its clients raise.
using System;

namespace UesApplicationClient
{
    public static class UesDataType
    {
        /// <summary>
        /// A message and/or exception that a client reports to its log handlers.
        /// </summary>
        public class LogEventArgs : EventArgs
        {
            public LogEventArgs(string message, Exception exception)
            {
                Message = message;
                Exception = exception;
            }

            public string Message { get; private set; }

            public Exception Exception { get; private set; }
        }
    }
}
