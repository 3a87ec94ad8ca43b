/*
 * Holds process-wide logging settings: the default level, per-tag level overrides and the list of
 * log providers. Each change to the providers copies the current array, edits the copy and swaps
 * in a new array under _Lock. A reader therefore keeps a snapshot that later changes never touch.
 * Tag overrides have their own lock, while DefaultLogLevel has none.
 */
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;

namespace VALMEBEX.IceLink
{
    internal class LogConfiguration
    {
        private static object _Lock = new object();

        private static object _TagOverridesLock = new object();

        /// <summary>
        /// The count is kept in step with _LogProviders, and HasProviders reads it without taking
        /// the lock.
        /// </summary>
        private static int _ProviderCount;

        private static LogProvider[] _LogProviders = new LogProvider[0];

        /// <summary>
        /// The default log level when a log tag doesn't have an overridden level.
        /// </summary>
        public static LogLevel DefaultLogLevel { get; set; }

        /// <summary>
        /// Gets or sets the tag overrides.
        /// </summary>
        private static Dictionary<string, LogLevel> _TagOverrides { get; set; }

        public static bool HasProviders
        {
            get { return _ProviderCount > 0; }
        }//End Property

        static LogConfiguration()
        {
            DefaultLogLevel = LogLevel.Info;
            _TagOverrides = new Dictionary<string, LogLevel>();
        }//End Constructor

        /// <summary>
        /// A null tag, or a tag with no override, falls back to DefaultLogLevel as it stands at the
        /// time of the call.
        /// </summary>
        public static LogLevel GetTagLogLevel(string tag)
        {
            if (tag != null)
            {
                lock (_TagOverridesLock)
                {
                    if (_TagOverrides.ContainsKey(tag))
                    {
                        return _TagOverrides[tag];
                    }
                }//End lock
            }//End if

            return DefaultLogLevel;
        }//End Method

        /// <summary>
        /// A null tag is ignored, and setting the same tag again replaces its earlier level.
        /// </summary>
        public static void SetTagLogLevel(string tag, LogLevel logLevel)
        {
            if (tag != null)
            {
                lock (_TagOverridesLock)
                {
                    _TagOverrides[tag] = logLevel;
                }//End lock
            }//End if
        }//End Method

        public static void AddLogProvider(LogProvider provider)
        {
            lock (_Lock)
            {
                var providers = new List<LogProvider>(_LogProviders);
                providers.Add(provider);
                _ProviderCount++;
                _LogProviders = providers.ToArray();
            }
        }

        public static bool RemoveLogProvider(LogProvider provider)
        {
            lock (_Lock)
            {
                var providers = new List<LogProvider>(_LogProviders);
                // List.Remove removes only the first matching entry. A provider added twice is
                // still registered once after one removal.
                if (!providers.Remove(provider)) return false;
                _ProviderCount--;
                _LogProviders = providers.ToArray();
            }

            return true;
        }

        public static void ClearLogProviders()
        {
            lock (_Lock)
            {
                _LogProviders = new LogProvider[0];
                _ProviderCount = 0;
            }
        }

        /// <summary>
        /// Returns the live array reference without locking. Because every change installs a new
        /// array, a reference taken earlier keeps its old contents.
        /// </summary>
        public static LogProvider[] LogProviders
        {
            get { return _LogProviders; }
        }
    }
}
