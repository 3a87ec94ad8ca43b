using System;
using System.Collections.Generic;

namespace VALMEBEX.IceLink.Diagnostics
{
    /// <summary>
    /// Inserts timers into code to evaluate latency or frequency of recurring events.
    /// </summary>
    [System.Runtime.InteropServices.ComVisibleAttribute(true)]
    public static class Timers
    {
        /// <summary>
        /// Internal log.
        /// </summary>
        private static ILog _log;

        /// <summary>
        /// The timer used for periodic output.
        /// </summary>
        private static ManagedTimer _outputTimer;

        /// <summary>
        /// The current output interval value.
        /// </summary>
        private static int _outputInterval;
        /// <summary>
        /// Every timer handed out by the factory methods stays here until RemoveTimer is called,
        /// and each one is logged on every tick.
        /// </summary>
        private static List<Timer> _timers;

        /// <summary>
        /// OutputInterval is set last so the log and the list exist before any output timer could
        /// start; its value of 0 keeps the output timer off by default.
        /// </summary>
        static Timers()
        {
            _log = Log.GetLogger(typeof(Timers));
            _timers = new List<Timer>();
            OutputLogLevel = LogLevel.Debug;
            OutputInterval = 0;
        }

        /// <summary>
        /// If timers are enabled.
        /// </summary>
        /// <value>The enabled value.</value>
        public static bool Enabled
        {
            // Both conditions must hold, so a positive interval still produces nothing when the
            // log filters out OutputLogLevel.
            get { return OutputInterval > 0 && _log.IsLogEnabled(OutputLogLevel); }
        }

        /// <summary>
        /// The log level for periodic output, which determines the destination for output.
        /// </summary>
        /// <value>The log level.</value>
        /// <remarks>Defaults to LogLevel.Debug.</remarks>
        public static LogLevel OutputLogLevel { get; set; }

        /// <summary>
        /// The interval (in seconds) for periodic output. A value of 0 means timers are disabled entirely. A value greater than 0 is the
        /// periodic time in seconds between logging of timer stats.
        /// </summary>
        /// <value>The interval value.</value>
        public static int OutputInterval {
            get { return _outputInterval; }
            set {
                // Setting the same value again leaves the running timer alone, so its period is
                // not restarted.
                if (_outputInterval != value) {
                    if (value > 0) {
                        // The previous timer is stopped before a new one is made so two timers
                        // never log at once after an interval change.
                        if (_outputTimer != null) {
                            _outputTimer.Stop();
                            _outputTimer = null;
                        }
                        // The interval is in seconds and the timer takes milliseconds; for example
                        // 5 becomes 5000.
                        _outputTimer = new ManagedTimer(value * 1000, () => {
                            LogTick();
                        });
                        _outputTimer.Start();
                    }
                    else {
                        if (_outputTimer != null) {
                            _outputTimer.Stop();
                            _outputTimer = null;
                        }
                    } 
                    // The field is updated only after the timer has been swapped, and a value of 0
                    // or below turns output off.
                    _outputInterval = value;

                }
            }
        }

        /// <summary>
        /// Gets a duration timer.
        /// </summary>
        /// <param name="tag">The tag associated with the timer.</param>
        /// <returns>The duration timer.</returns>
        public static DurationTimer GetDurationTimer(string tag)
        {
            // Creation and registration happen under one lock so a concurrent RemoveTimer sees a
            // consistent list.
            lock (_timers) {
                var timer = new DurationTimer(tag);
                _timers.Add(timer);
                return timer;
            }
        }

        /// <summary>
        /// Gets a duration timer.
        /// </summary>
        /// <param name="type">The type associated with the timer.</param>
        /// <returns>The duration timer.</returns>
        public static DurationTimer GetDurationTimer(Type type)
        {
            // The type's full name is used as the tag, so every timer made from one type carries
            // the same tag.
            return GetDurationTimer(type.FullName);
        }

        /// <summary>
        /// Gets a rate timer.
        /// </summary>
        /// <param name="tag">The tag associated with the timer.</param>
        /// <returns>The rate timer.</returns>
        public static RateTimer GetRateTimer(string tag)
        {
            lock (_timers) {
                var timer = new RateTimer(tag);
                _timers.Add(timer);
                return timer;
            }
        }

        /// <summary>
        /// Gets a rate timer.
        /// </summary>
        /// <param name="type">The type associated with the timer.</param>
        /// <returns>The rate timer.</returns>
        public static RateTimer GetRateTimer(Type type)
        {
            return GetRateTimer(type.FullName);
        }

        internal static void RemoveTimer(Timer timer)
        {
            lock (_timers) {
                _timers.Remove(timer);
            }
        }

        /// <summary>
        /// This runs on the output timer's callback and walks a copy of the list taken under the lock
        /// that guards it.
        /// </summary>
        private static void LogTick()
        {
            if (Enabled) {
                Timer[] snapshot;
                lock (_timers) {
                    snapshot = _timers.ToArray();
                }
                foreach (var timer in snapshot) {
                    // Timers with no recorded data are skipped, so idle timers add no lines to the
                    // log.
                    if (timer.HasData) {
                        // A level outside the listed cases writes nothing.
                        switch (OutputLogLevel) {
                            case LogLevel.Verbose:
                                _log.Verbose(timer.GetStats());
                                break;
                            case LogLevel.Debug:
                                _log.Debug(timer.GetStats());
                                break;
                            case LogLevel.Info:
                                _log.Info(timer.GetStats());
                                break;
                            case LogLevel.Warn:
                                _log.Warn(timer.GetStats());
                                break;
                            case LogLevel.Error:
                                _log.Error(timer.GetStats());
                                break;
                            case LogLevel.Fatal:
                                _log.Fatal(timer.GetStats());
                                break;
                        }
                    }
                }
            }
        }
    }
}
