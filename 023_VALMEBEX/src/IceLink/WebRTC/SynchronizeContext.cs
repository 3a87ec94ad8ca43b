using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// An object that provides context when synchronizing media. For video, it must
    /// indicate the NTP timestamp associated with the frame.
    /// </summary>
    [ComVisible(true)]
    public class SynchronizeContext
    {
        private static ILog _log = Log.GetLogger(typeof(SynchronizeContext));

        /// <summary>
        /// The NTP timestamp ticks of the associated frame.
        /// </summary>
        [Obsolete]
        public long NtpTimestampTicks
        {
            get
            {
                // This property is an alias for SystemTimestamp and logs on every access.
                _log.Warn("Getting the value of NtpTimestampTicks is deprecated. Use SystemTimestamp instead.");
                return SystemTimestamp;
            }
            set
            {
                _log.Warn("Setting the value of NtpTimestampTicks is deprecated. Use SystemTimestamp instead.");
                SystemTimestamp = value;
            }
        }

        /// <summary>
        /// The system timestamp ticks of the associated frame.
        /// </summary>
        public long SystemTimestamp { get; set; }

        /// <summary>
        /// Initializes a new synchronize context.
        /// </summary>
        /// <param name="systemTimestamp">The system timestamp of the associated frame.</param>
        public SynchronizeContext(long systemTimestamp)
        {
            SystemTimestamp = systemTimestamp;
        }

        /// <summary>
        /// Initializes a new synchronize context.
        /// </summary>
        /// <param name="ntpTimestampTicks">The NTP timestamp of the associated frame.</param>
        /// <param name="systemTimestamp">The system timestamp of the associated frame.</param>
        [Obsolete]
        public SynchronizeContext(long ntpTimestampTicks, long systemTimestamp)
        {
            _log.Warn("SynchronizeContext(long,long) is deprecated. Use SynchronizeContext(long) instead.");
            // The NTP value is never stored. The warning only appears when it differs from the
            // system timestamp, so an equal value gives no sign that it is ignored.
            if (ntpTimestampTicks != systemTimestamp)
            {
                _log.Warn("NtpTimestampTicks is deprecated and ignored. Use SystemTimestamp instead.");
            }
            SystemTimestamp = systemTimestamp;
        }
    }
}
