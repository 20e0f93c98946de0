/*
 * Sets up a single shared logger that takes its log level, file-name root and log folder from the
 * app settings, then configures log4net from a config file in that folder or, failing that, from
 * an embedded resource. Public write methods look up the file name of the calling assembly as a
 * caller tag and pass it, with a severity and a target file kind, to WriteLogEx. WriteLogEx builds
 * one "caller|severity|MSG=text" line and sends it to the log4net logger at a level chosen by the
 * severity. DebugLog, DebugLogDetail and PerformanceLog first check LogMode and write nothing
 * unless the mode matches. The constructor must settle the directory and name root before calling
 * InitLog4netLogging, because that method uses both to find the config file and to redirect file
 * appenders.
 */
using System;
using System.IO;
using System.Reflection;
using System.Diagnostics;
using System.Configuration;
using System.Threading;
using System.Xml;
using System.Text;

namespace DalbeTia.Common.Log
{
    /// <summary>
    /// Singleton Logger class that creates log paths and creates log files to handle exceptions, logging, and performance.
    /// Calls are based off LogParams class that logger class derives from.
    /// The log path and file name are based off of the application running
    /// Usage:
	///
	///     if (Log.Logger.Instance.LogMode == Logger.LoggingMode.DEBUG) //reads the LogLevel setting from the App.config file
    ///         Log.Logger.Instance.WriteLog("MarkPositionForDeletion(" + tmpName + ")");
    ///   
    /// </summary>
    public sealed class Logger : LogParams
    {
        #region singleton
        /// <summary>
        /// Created on first read of Instance; the constructor is private, so Instance is the only
        /// way to get a Logger.
        /// </summary>
        private static Logger _instance;
        private readonly ReaderWriterLock _padLock = new ReaderWriterLock();

        private ReaderWriterLock PadLock
        {
            get { return this._padLock; }
        }
        #endregion singleton

        #region Log4Net
        /// <summary>
        /// Assigned only in InitLog4netLogging, which the constructor calls, so every WriteLogEx
        /// call goes through a configured logger.
        /// </summary>
        private log4net.ILog _log4netLogger;
        #endregion

        #region properties
        private string logFileNameRoot = string.Empty;
        private string logFileDirectory = string.Empty;
        /// <summary>
        /// Starts as NORMAL and is overwritten from the LogLevel setting; because the setter is
        /// public, changing it at run time changes what the level-gated methods write from the next
        /// call on.
        /// </summary>
        private LoggingMode logMode = LoggingMode.NORMAL;

        public LoggingMode LogMode
        {
            get { return this.logMode; }
            set { this.logMode = value; }
        }

        public static Logger Instance
        {
            get
            {
                // The first access runs the constructor, which reads configuration and configures
                // log4net.
                if (_instance == null)
                {
                    _instance = new Logger();
                }
                return _instance;
            }
        }
        #endregion properties

        #region constructor
        private Logger()
        {
            // This local shadows the field and reaches it only through the LogMode setter at the
            // end of the switch.
            LoggingMode logMode = Common.Log.Logger.LoggingMode.NORMAL;
            string config_val =
                ConfigurationManager.AppSettings["LogLevel"] ?? string.Empty;
            // Matching is exact and case-sensitive, so "debug" or a missing key falls to the
            // default and gives NORMAL.
            switch (config_val)
            {
                case "DEBUG":
                    logMode = Logger.LoggingMode.DEBUG;
                    break;
                case "DEBUGDETAILED":
                    logMode = Logger.LoggingMode.DEBUGDETAILED;
                    break;
                case "NORMAL":
                    logMode = Logger.LoggingMode.NORMAL;
                    break;
                case "PERFORMANCE":
                    logMode = Logger.LoggingMode.PERFORMANCE;
                    break;
                default:
                    logMode = Logger.LoggingMode.NORMAL;
                    break;
            }
            LogMode = logMode;

            this.logFileNameRoot = ConfigurationManager.AppSettings["ServerName"];
            this.logFileDirectory = ConfigurationManager.AppSettings["localLogFolder"];


            // Without a ServerName setting, the entry assembly's file name is used, for example
            // "Worker" for Worker.exe; GetEntryAssembly can be null when the process was not
            // started from a managed executable, and then a fixed fallback name is used.
            if (string.IsNullOrEmpty(this.logFileNameRoot))
            {
                if (Assembly.GetEntryAssembly() != null)
                    this.logFileNameRoot = Path.GetFileNameWithoutExtension(Assembly.GetEntryAssembly().Location);
                else
                    this.logFileNameRoot = "Velocity.Net";
            }

            if (string.IsNullOrEmpty(this.logFileDirectory))
            {
                // Without a localLogFolder setting, logs go to the application's base directory.
                this.logFileDirectory = AppDomain.CurrentDomain.BaseDirectory;
            }
            // Must run last, since it reads logFileDirectory and logFileNameRoot.
            InitLog4netLogging();
        }

        #endregion

        #region exception
        /// <summary>
        /// GetCallingAssembly reports the assembly whose code called this method, which is why
        /// every public overload does the lookup itself: moved into a shared helper, it would
        /// report this logger's own assembly. The "new" modifier hides a base-class member with the
        /// same signature.
        /// </summary>
        public new void WriteException(Exception ex)
        {
            string LogFileName = string.Empty;
            if (Assembly.GetCallingAssembly() != null)
                LogFileName = Path.GetFileNameWithoutExtension(Assembly.GetCallingAssembly().Location);
            this.WriteException(ex, string.Empty, null, LogFileName);
        }

        public new void WriteException(Exception ex, string message)
        {
            string LogFileName = string.Empty;
            if (Assembly.GetCallingAssembly() != null)
                LogFileName = Path.GetFileNameWithoutExtension(Assembly.GetCallingAssembly().Location);
            this.WriteException(ex, message, null, LogFileName);
        }

        private void WriteException(Exception ex, string message, string source, string caller)
        {
            // For example, message "Save failed" gives "Save failed - " followed by the full
            // exception text, stack trace included; an empty message gives the exception text
            // alone.
            string text = message == string.Empty ? ex.ToString() : message + " - " + ex.ToString();

            // Exceptions are always logged at ERRO with the EXCEPTION file kind and a trailing
            // newline.
            this.WriteLogEx(Severity.ERRO, text + '\n', LoggingFile.EXCEPTION, caller);
        }
        #endregion exception        

        #region Logging
        /// <summary>
        /// This method writes an actual log entry to our log files
        /// </summary>
        /// <param name="severity"></param>
        /// <param name="msg"></param>
        /// <param name="whichFile"></param>
        /// <param name="caller"></param>
        private void WriteLogEx(Severity severity, string msg, LoggingFile whichFile, string caller)
        {
            if (this.logFileNameRoot == null || this.logFileDirectory == null)
                return;

            // With directory D:\Logs and root Server1, an EXCEPTION entry gives
            // D:\Logs\Server1_Exception_ followed by the current local date as yyyyMMdd and
            // ".log".
            string filePath = this.logFileDirectory + '\\' + this.logFileNameRoot;
            DateTime dtime = System.DateTime.Now;
            
            switch(whichFile)
            { 
                case LoggingFile.EXCEPTION:
                    filePath += "_Exception_" + dtime.ToString("yyyyMMdd") + ".log";
                    break;
                case LoggingFile.PERFORMANCE:
                    filePath += "_Performance_" + dtime.ToString("yyyyMMdd") + ".log";
                    break;
                case LoggingFile.LOG:
                default:
                    filePath += "_" + dtime.ToString("yyyyMMdd") + ".log";
                    break;
            }

            // A null caller or message becomes empty; for example caller "Worker", INFO and
            // "started" give "Worker|INFO|MSG=started".
            StringBuilder sb = new StringBuilder();
            sb.Append((caller == null ? "" : caller) + "|");
            sb.Append(severity.ToString() + "|");
            sb.Append("MSG=");
            sb.Append(msg == null ? "" : msg);

            // PERF maps to log4net Debug, so performance entries appear only if the log4net
            // configuration enables Debug for this logger; any severity not listed is written at
            // Info.
            switch (severity)
            {
                case Severity.INFO:
                    this._log4netLogger.Info(sb.ToString());
                    return;
                case Severity.DEBG:
                    this._log4netLogger.Debug(sb.ToString());
                    return;
                case Severity.ERRO:
                    this._log4netLogger.Error(sb.ToString());
                    return;
                case Severity.WARN:
                    this._log4netLogger.Warn(sb.ToString());
                    return;
                case Severity.PERF:
                    this._log4netLogger.Debug(sb.ToString());
                    return;
                default:
                    this._log4netLogger.Info(sb.ToString());
                    return;
            }
        }


        /// <summary>
        /// The one-argument form always writes at INFO to the LOG file kind.
        /// </summary>
        public void WriteLog(string msg)
        {
            string LogFileName = string.Empty;
            if (Assembly.GetCallingAssembly() != null)
                LogFileName = Path.GetFileNameWithoutExtension(Assembly.GetCallingAssembly().Location);
            this.WriteLogEx(Severity.INFO, msg, LoggingFile.LOG, LogFileName);
        }

        public void WriteLog(Severity severity, string msg)
        {
            string LogFileName = string.Empty;
            if (Assembly.GetCallingAssembly() != null)
                LogFileName = Path.GetFileNameWithoutExtension(Assembly.GetCallingAssembly().Location);
            this.WriteLogEx(severity, msg, LoggingFile.LOG, LogFileName);
        }

        /// <summary>
        /// Writes log as StringBuilder.Format(params object[] args)
        /// </summary>
        /// <param name="msg">Format string same as StringBuilder.format: "i = {0} i*2 = {1}"</param>
        /// <param name="args">ex: i, i*2 </param>
        public void WriteLog(string msg, params object[] args)
        {
            string LogFileName = string.Empty;
            if (Assembly.GetCallingAssembly() != null)
                LogFileName = Path.GetFileNameWithoutExtension(Assembly.GetCallingAssembly().Location);
            // string.Format throws FormatException when the format names more arguments than
            // given, such as "{1}" with one argument, and that exception reaches the caller.
            this.WriteLogEx(Severity.INFO, string.Format(msg, args), LoggingFile.LOG, LogFileName);
        }

        /// <summary>
        /// Error specific write method
        /// </summary>
        /// <param name="msg">Format string same as StringBuilder.format: "i = {0} i*2 = {1}"</param>
        /// <param name="args">ex: i, i*2 </param>
        public void WriteError(string msg, params object[] args)
        {
            string LogFileName = string.Empty;
            if (Assembly.GetCallingAssembly() != null)
                LogFileName = Path.GetFileNameWithoutExtension(Assembly.GetCallingAssembly().Location);
            // Errors written here go to the LOG file kind, not the EXCEPTION kind that
            // WriteException uses.
            this.WriteLogEx(Severity.ERRO, string.Format(msg, args), LoggingFile.LOG, LogFileName);
        }

        public void WriteLog(Severity severity, string msg, LoggingFile whichFile)
        {
            string LogFileName = string.Empty;
            if (Assembly.GetCallingAssembly() != null)
                LogFileName = Path.GetFileNameWithoutExtension(Assembly.GetCallingAssembly().Location);
            this.WriteLogEx(severity, msg, whichFile, LogFileName);
        }
        #endregion Logging

        #region logging levels
        public void DebugLog(string msg)
        {
            // DEBUG mode only; in DEBUGDETAILED mode this method writes nothing, while
            // DebugLogDetail writes in both.
            if (LogMode == LoggingMode.DEBUG)
            {
                string LogFileName = string.Empty;
                if (Assembly.GetCallingAssembly() != null)
                    LogFileName = Path.GetFileNameWithoutExtension(Assembly.GetCallingAssembly().Location);
                this.WriteLogEx(Severity.DEBG, msg, LoggingFile.LOG, LogFileName);
            }
        }

        public void DebugLogDetail(string msg)
        {
            if ((LogMode == LoggingMode.DEBUG) || (LogMode == LoggingMode.DEBUGDETAILED))
            {
                string LogFileName = string.Empty;
                if (Assembly.GetCallingAssembly() != null)
                    LogFileName = Path.GetFileNameWithoutExtension(Assembly.GetCallingAssembly().Location);
                this.WriteLogEx(Severity.DEBG, msg, LoggingFile.LOG, LogFileName);
            }
        }

        public void PerformanceLog(string msg)
        {
            // Only PERFORMANCE mode writes here, and in that mode both debug methods stay silent.
            if (LogMode == LoggingMode.PERFORMANCE)
            {
                string LogFileName = string.Empty;
                if (Assembly.GetCallingAssembly() != null)
                    LogFileName = Path.GetFileNameWithoutExtension(Assembly.GetCallingAssembly().Location);
                this.WriteLogEx(Severity.PERF, msg, LoggingFile.PERFORMANCE, LogFileName);
            }
        }
        #endregion

        #region setLogging
        private void InitLog4netLogging()
        {
            // Records which configuration source was used, for the closing diagnostic line.
            bool useResStr = false;

            var client = new System.Xml.XmlDocument();

            // The file is looked for in the log directory; if it cannot be loaded the repository
            // is left unconfigured, which the check below detects.
            log4net.Config.XmlConfigurator.Configure(new FileInfo(this.logFileDirectory + @"\DalbeTia.Common.log4net"));
            this._log4netLogger = log4net.LogManager.GetLogger("VeldevexCommonLogger");

            //load the configuration from log4net config resource if file cannot be found
            if (!log4net.LogManager.GetRepository().Configured || !this._log4netLogger.IsErrorEnabled)
            {
                // Falls back to the embedded resource XML when the repository is still
                // unconfigured or Error level is not enabled for this logger.
                client.LoadXml(Properties.Resource.log4net);

                System.Xml.XmlElement element = client.DocumentElement;
                log4net.Config.XmlConfigurator.Configure(element);

                useResStr = true;
            }


            //if not running from a console/winform application, point the file appender at logFileNameRoot.log (or Velocity.Net.log) in the log directory
            if (Assembly.GetEntryAssembly() == null)
            {
                // Without an entry assembly, the first appender whose exact type is FileAppender
                // or RollingFileAppender is pointed at directory\root.log and reopened with
                // ActivateOptions; the break leaves any later file appenders unchanged.
                log4net.Appender.IAppender[] appenders = this._log4netLogger.Logger.Repository.GetAppenders();
                foreach (log4net.Appender.IAppender appender in appenders)
                {
                    Type t = appender.GetType();

                    if (t.Equals(typeof(log4net.Appender.FileAppender)) | t.Equals(typeof(log4net.Appender.RollingFileAppender)))
                    {
                        string originalLogFile = ((log4net.Appender.FileAppender)appender).File;

                        if (!string.IsNullOrEmpty(this.logFileNameRoot))
                        {
                            ((log4net.Appender.FileAppender)appender).File = logFileDirectory + '\\' + logFileNameRoot + ".log";
                        }
                        else
                        {
                            ((log4net.Appender.FileAppender)appender).File = logFileDirectory + '\\' + "Velocity.Net.log";
                        }

                        ((log4net.Appender.FileAppender)appender).ActivateOptions();
                        // These two lines are written after the appender is reopened, so they go
                        // to the new file.
                        this._log4netLogger.Info("original log file name: " + originalLogFile);
                        this._log4netLogger.Info("log file name changed to: " + ((log4net.Appender.FileAppender)appender).File);
                        break;
                    }
                }
            }
            


            // Each construction ends by logging the configuration source, directory and name root
            // at Info.
            if (useResStr)
                this._log4netLogger.Info("intialized log4net from resource string");
            else
                this._log4netLogger.Info("intialized log4net from .log4net file");

            this._log4netLogger.Info("logFileDirectory: " + this.logFileDirectory);
            this._log4netLogger.Info("logFileNameRoot: " + this.logFileNameRoot);            
        }      
        #endregion setLogging
    }
}
