namespace WLConfigUtility
{
    /// <summary>
    /// Log levels, most severe first: a configured level L lets through every entry whose level
    /// is at most L, so "configured &gt;= entry" means the entry is at least as severe as asked.
    /// The spellings used by the parts stand as equal values.
    /// </summary>
    public enum WLLogLevel
    {
        Critical = 0,
        CRITICAL = Critical,
        Fatal = Critical,
        FATAL = Critical,
        MANDATORY = Critical,

        Error = 1,
        ERROR = Error,
        Errors = Error,
        ERRORS = Error,
        Err = Error,
        Exception = Error,
        EXCEPTION = Error,

        Warning = 2,
        WARNING = Warning,
        Warn = Warning,
        WARN = Warning,

        Info = 3,
        INFO = Info,
        Normal = Info,
        Notice = Info,
        REL = Info,
        FlowSummary = Info,

        Debug = 4,
        DEBUG = Debug,
        DEBUGGING = Debug,
        Debuginfo = Debug,
        InfoMany = Debug,
        Verbose = Debug,
        PERFORMANCE = Debug,
        PerformanceTimer = Debug,

        Trace = 5,
        TRACE = Trace,
        FLOW_TRACE = Trace,
        SpecialTracing = Trace,
        FULL = Trace,
        MAX = Trace
    }
}
