namespace DalbeTia.Common.Log
{
    /// <summary>
    /// Base of Logger: the log levels that the LogLevel app setting selects.
    /// </summary>
    public abstract class LogParams
    {
        public enum LoggingMode
        {
            NORMAL,
            DEBUG,
            DEBUGDETAILED,
            PERFORMANCE
        }
    }

    /// <summary>The level written in each entry ("caller|SEV|MSG=...").</summary>
    public enum Severity
    {
        INFO,
        DEBG,
        ERRO,
        WARN,
        PERF
    }

    /// <summary>Which file an entry goes to.</summary>
    public enum LoggingFile
    {
        LOG,
        EXCEPTION,
        PERFORMANCE
    }
}
