using System;
using System.Collections.Concurrent;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Provides control over logging and debugging.
    /// </summary>
    [ComVisible(true)]
    public class Log
    {
        // ===== Static ==========

        /// <summary>
        /// An instance of ILog for general logging.
        /// </summary>
        private static ILog _staticLogger;

        /// <summary>
        /// Gets or sets the default logging level. Log events that have a level that is
        /// lower than the default log level will be suppressed.
        /// </summary>
        public static LogLevel LogLevel
        {
            // This is the process-wide level. Per-tag overrides set through SetTagOverride take
            // precedence for their tags.
            get { return LogConfiguration.DefaultLogLevel; }
            set { LogConfiguration.DefaultLogLevel = value; }
        }

        static Log()
        {
            // The static Log methods all write through this one logger, under the tag "VALMEBEX".
            _staticLogger = new AsyncLogger("VALMEBEX");
        }

        /// <summary>
        /// Gets or sets the log provider that will handle all log output. Only one log provider
        /// can be registered at a time. Use the AddProvider method if you would like to receive
        /// log output in two or more log providers.
        /// </summary>
        /// <seealso cref="AddProvider(LogProvider)"/>
        public static LogProvider Provider
        {
            get
            {
                var logProviders = LogConfiguration.LogProviders;
                if (logProviders.Length == 0)
                {
                    return null;
                }

                return logProviders[0];
            }
            set
            {
                // Setting this replaces every registered provider. Assigning null clears the list,
                // then fails in RegisterProvider when it reads provider.Level.
                LogConfiguration.ClearLogProviders();
                Log.RegisterProvider(value);
            }
        }

        /// <summary>
        /// Gets the log providers that will handle all log output.
        /// </summary>
        public static LogProvider[] Providers
        {
            get { return LogConfiguration.LogProviders; }
        }

        /// <summary>
        /// Adds a log provider. 
        /// </summary>
        /// <param name="provider">The log provider in which to receive log output.</param>
        public static void AddProvider(LogProvider provider)
        {
            Log.RegisterProvider(provider);
        }

        /// <summary>
        /// Adds a log provider. 
        /// </summary>
        /// <param name="provider">The log provider in which to receive log output.</param>
        public static void RegisterProvider(LogProvider provider)
        {
            LogConfiguration.AddLogProvider(provider);

            // The default level only ever drops here, so a verbose provider makes the Is*Enabled
            // checks pass. Removing that provider later does not raise the level back.
            if (provider.Level < LogConfiguration.DefaultLogLevel)
            {
                LogConfiguration.DefaultLogLevel = provider.Level;
            }
        }

        /// <summary>
        /// Adds a log provider to the given log level. 
        /// </summary>
        /// <param name="provider">The log provider in which to receive log output.</param>
        /// <param name="level">The log level to for which to receive log output.</param>
        public static void AddProvider(LogProvider provider, LogLevel level)
        {
            Log.RegisterProvider(provider, level);
        }

        /// <summary>
        /// Adds a log provider to the given log level. 
        /// </summary>
        /// <param name="provider">The log provider in which to receive log output.</param>
        /// <param name="level">The log level to for which to receive log output.</param>
        public static void RegisterProvider(LogProvider provider, LogLevel level)
        {
            // The level is written onto the provider before registration, so the lowering check
            // above sees the new level.
            provider.Level = level;
            Log.RegisterProvider(provider);
        }

        /// <summary>
        /// Removes a log provider. 
        /// </summary>
        /// <param name="provider">The log provider to remove.</param>
        /// <returns>A value indicating if the log provider was removed (true) or if it wasn't to begin with (false).</returns>
        public static bool RemoveProvider(LogProvider provider)
        {
            return Log.UnregisterProvider(provider);
        }

        /// <summary>
        /// Removes a log provider. 
        /// </summary>
        /// <param name="provider">The log provider to remove.</param>
        /// <returns>A value indicating if the log provider was removed (true) or if it wasn't to begin with (false).</returns>
        public static bool UnregisterProvider(LogProvider provider)
        {
            return LogConfiguration.RemoveLogProvider(provider);
        }

        /// <summary>
        /// Removes all log providers.
        /// </summary>
        public static void RemoveProviders()
        {
            UnregisterProviders();
        }

        /// <summary>
        /// Removes all log providers.
        /// </summary>
        public static void UnregisterProviders()
        {
            LogConfiguration.ClearLogProviders();
        }

        /// <summary>
        /// Sets the log level for a given tag.
        /// </summary>
        /// <param name="tag">The tag whose log level should be set.</param>
        /// <param name="level">The log level for the tag.</param>
        public static void SetTagOverride(string tag, LogLevel level)
        {
            LogConfiguration.SetTagLogLevel(tag, level);
        }

        /// <summary>
        /// Flushes all log providers.
        /// </summary>
        public static void Flush()
        {
            _staticLogger.Flush();
        }

        /// <summary>
        /// Gets a logger associated with a particular log tag.
        /// </summary>
        /// <param name="tag">The log tag.</param>
        /// <returns>An ILog instance.</returns>
        public static ILog GetLogger(string tag)
        {
            return new AsyncLogger(tag);
        }

        /// <summary>
        /// Gets a logger associated with a specific type.
        /// </summary>
        /// <param name="type">The type associated with the log instance.</param>
        /// <returns>An ILog instance.</returns>
        public static ILog GetLogger(Type type)
        {
            // Loggers by type use the full type name as their tag, so tag overrides must use that
            // same full name.
            return GetLogger(type.FullName);
        }

        /// <summary>
        /// Gets a logger associated with a particular log tag and sets the tag's log level. 
        /// This method is useful when setting up detailed logging configurations.
        /// </summary>
        /// <param name="tag">The log tag.</param>
        /// <param name="level">The log tag level.</param>
        /// <returns>An ILog instance.</returns>
        public static ILog GetLogger(string tag, LogLevel level)
        {
            LogConfiguration.SetTagLogLevel(tag, level);
            return GetLogger(tag);
        }

        /// <summary>
        /// Gets a logger associated with a specific type and sets the type's log level.
        /// </summary>
        /// <param name="type">The type associated with the log instance.</param>
        /// <param name="level">The log tag level.</param>
        /// <returns>An ILog instance.</returns>
        public static ILog GetLogger(Type type, LogLevel level)
        {
            return GetLogger(type.FullName, level);
        }

        /// <summary>
        /// Gets a boolean value indicating whether or not logging to verbose is enabled.
        /// This method can be used in to test if verbose logging is enabled before an expensive
        /// String conversion.
        /// </summary>
        public static bool IsVerboseEnabled
        {
            // These checks read only the default level. They ignore tag overrides and provider
            // levels.
            get { return LogConfiguration.DefaultLogLevel <= LogLevel.Verbose; }
        }

        /// <summary>
        /// Gets a boolean value indicating whether or not logging to debug is enabled.
        /// This method can be used in to test if debug logging is enabled before an expensive
        /// String conversion.
        /// </summary>
        public static bool IsDebugEnabled
        {
            get { return LogConfiguration.DefaultLogLevel <= LogLevel.Debug; }
        }

        /// <summary>
        /// Gets a boolean value indicating whether or not logging to info is enabled.
        /// This method can be used in to test if info logging is enabled before an expensive
        /// String conversion.
        /// </summary>
        public static bool IsInfoEnabled
        {
            get { return LogConfiguration.DefaultLogLevel <= LogLevel.Info; }
        }

        /// <summary>
        /// Gets a boolean value indicating whether or not logging to warn is enabled.
        /// This method can be used in to test if warn logging is enabled before an expensive
        /// String conversion.
        /// </summary>
        public static bool IsWarnEnabled
        {
            get { return LogConfiguration.DefaultLogLevel <= LogLevel.Warn; }
        }

        /// <summary>
        /// Gets a boolean value indicating whether or not logging to error is enabled.
        /// This method can be used in to test if error logging is enabled before an expensive
        /// String conversion.
        /// </summary>
        public static bool IsErrorEnabled
        {
            get { return LogConfiguration.DefaultLogLevel <= LogLevel.Error; }
        }

        /// <summary>
        /// Gets a boolean value indicating whether or not logging to fatal is enabled.
        /// This method can be used in to test if fatal logging is enabled before an expensive
        /// String conversion.
        /// </summary>
        public static bool IsFatalEnabled
        {
            get { return LogConfiguration.DefaultLogLevel <= LogLevel.Fatal; }
        }

        /// <summary>
        /// Log verbose output.
        /// </summary>
        /// <param name="message">The message value to log.</param>
        public static void Verbose(string message)
        {
            _staticLogger.Verbose(message);
        }

        /// <summary>
        /// Log debug output.
        /// </summary>
        /// <param name="message">The message value to log.</param>
        public static void Debug(string message)
        {
            _staticLogger.Debug(message);
        }

        /// <summary>
        /// Log informational output.
        /// </summary>
        /// <param name="message">The message value to log.</param>
        public static void Info(string message)
        {
            _staticLogger.Info(message);
        }

        /// <summary>
        /// Log warning output.
        /// </summary>
        /// <param name="message">The message value to log.</param>
        public static void Warn(string message)
        {
            _staticLogger.Warn(message);
        }

        /// <summary>
        /// Log error output.
        /// </summary>
        /// <param name="message">The message value to log.</param>
        public static void Error(string message)
        {
            _staticLogger.Error(message);
        }

        /// <summary>
        /// Log fatal error output.
        /// </summary>
        /// <param name="message">The message value to log.</param>
        public static void Fatal(string message)
        {
            _staticLogger.Fatal(message);
        }

        /// <summary>
        /// Log verbose output with an exception.
        /// </summary>
        /// <param name="message">The message value to log.</param>
        /// <param name="ex">The exception that occurred.</param>
        public static void Verbose(string message, Exception ex)
        {
            _staticLogger.Verbose(message, ex);
        }

        /// <summary>
        /// Log debug output with an exception.
        /// </summary>
        /// <param name="message">The message value to log.</param>
        /// <param name="ex">The exception that occurred.</param>
        public static void Debug(string message, Exception ex)
        {
            _staticLogger.Debug(message, ex);
        }

        /// <summary>
        /// Log informational output with an exception.
        /// </summary>
        /// <param name="message">The message value to log.</param>
        /// <param name="ex">The exception that occurred.</param>
        public static void Info(string message, Exception ex)
        {
            _staticLogger.Info(message, ex);
        }

        /// <summary>
        /// Log warning output with an exception.
        /// </summary>
        /// <param name="message">The message value to log.</param>
        /// <param name="ex">The exception that occurred.</param>
        public static void Warn(string message, Exception ex)
        {
            _staticLogger.Warn(message, ex);
        }

        /// <summary>
        /// Log error output with an exception.
        /// </summary>
        /// <param name="message">The message value to log.</param>
        /// <param name="ex">The exception that occurred.</param>
        public static void Error(string message, Exception ex)
        {
            _staticLogger.Error(message, ex);
        }

        /// <summary>
        /// Log a serious error with an exception.
        /// </summary>
        /// <param name="message">The message value to log.</param>
        /// <param name="ex">The exception that occurred.</param>
        public static void Fatal(string message, Exception ex)
        {
            _staticLogger.Fatal(message, ex);
        }

        /// <summary>
        /// Writes a string to the log.
        /// </summary>
        /// <param name="text">The text to write.</param>
        public static void WriteLine(string text)
        {
            _staticLogger.Log(text);
        }
    }
}
