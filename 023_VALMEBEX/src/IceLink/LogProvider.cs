using System;
using System.Linq;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Defines a general interface for implementing custom log providers.
    /// </summary>
    [ComVisible(true)]
    public abstract class LogProvider
    {
        /// <summary>
        /// The current process's identifier.
        /// </summary>
        protected int ProcessId
        {
            get;
            private set;
        }

        /// <summary>
        /// Gets or sets the level at which output will be handled by this log provider.
        /// </summary>
        public LogLevel Level { get; set; }

        /// <summary>
        /// Gets or sets an optional filter that can be used to prevent log output from ever
        /// reaching this log provider. The filter will be invoked before this log provider's
        /// underlying DoLog method is invoked and the Level will be checked beforehand.
        /// </summary>
        public Function1<LogEvent, bool> Filter { get; set; }

        /// <summary>
        /// Initializes a new instance of the <see cref="LogProvider" /> class.
        /// </summary>
        public LogProvider()
        {
            // The provider level defaults to Info. Registering with an explicit level overrides
            // that before the provider joins the list.
            this.Level = LogLevel.Info;
            this.ProcessId = Platform.Instance.ProcessId;
        }

        /// <summary>
        /// Logs the specified log event.
        /// </summary>
        /// <param name="logEvent">The log event.</param>
        public void Log(LogEvent logEvent)
        {
            // The level check runs before the filter, so the filter never sees events below Level.
            if (logEvent.Level >= Level)
            {
                try
                {
                    // Exceptions from the filter or from DoLog are swallowed, so a failing
                    // provider drops the event silently.
                    var okayToLog = true;
                    if (Filter != null)
                    {
                        okayToLog = Filter(logEvent);
                    }

                    if (okayToLog)
                    {
                        DoLog(logEvent);
                    }
                }
                catch
                {
                    // Don't let the log provider break the rest of the application.
                    
                }//End try/catch
            }//End if
        }//End Method

        protected abstract void DoLog(LogEvent logEvent);

        protected string GetPrefix(LogLevel level, bool includeTimestamp)
        {
            string prefix = GetLogLevelString(level);
            if (includeTimestamp)
            {
                prefix = String.Format("{0} {1}", prefix, GetPrefixTimestamp(DateTime.UtcNow));
            }//End if

            return prefix;
        }//End Method

        /// <summary>
        /// Generates the log line given a log event.
        /// </summary>
        /// <param name="logEvent">The log event.</param>
        /// <returns>A formatted log line.</returns>
        protected virtual string GenerateLogLine(LogEvent logEvent)
        {
            var product = GetProduct();
            var text = String.Format("[{0}][{1}][{2}] {3} [{4}][{5}] {6} {7}",
                product,
                ProcessId,
                logEvent.ThreadId,
                GetLogLevelString(logEvent.Level),
                logEvent.Tag == null ? "-" : logEvent.Tag,
                logEvent.Scope == null ? "-" : logEvent.Scope,
                GetPrefixTimestamp(logEvent.Timestamp),
                logEvent.Message);

            if (logEvent.Exception != null)
            {
                // The exception text follows on new lines after the message, so one event can span
                // several output lines.
                text += String.Format("\n{0}", logEvent.Exception.ToString());
            }//End if

            return text;
        }//End Method

        /// <summary>
        /// Gets the product that is currently being logged.
        /// </summary>
        /// <returns>The product being logged.</returns>
        public static string GetProduct()
        {
            return "IceLink";
        }//End Method

        /// <summary>
        /// Gets the name of the log level.
        /// </summary>
        /// <param name="level">The level for which the name will be returned.</param>
        /// <returns>A string representation of the log level.</returns>
        public static string GetLogLevelString(LogLevel level)
        {
            switch (level)
            {
                case LogLevel.Verbose:
                    return "VERBOSE";

                case LogLevel.Debug:
                    // Names are padded to seven characters so that log columns line up.
                    return "DEBUG  ";

                case LogLevel.Info:
                    return "INFO   ";

                case LogLevel.Warn:
                    return "WARN   ";

                case LogLevel.Error:
                    return "ERROR  ";

                case LogLevel.Fatal:
                    return "FATAL  ";

                default:
                    return "NONE   ";
            }
        }//End Method

        /// <summary>
        /// Gets the prefix name of a timestamp.
        /// </summary>
        /// <param name="timestamp">The timestamp.</param>
        /// <returns>A string representation of the timestamp.</returns>
        public static string GetPrefixTimestamp(DateTime timestamp)
        {
            return Iso8601Timestamp.DateTimeToIso8601(timestamp);
        }//End Method
    }
}
