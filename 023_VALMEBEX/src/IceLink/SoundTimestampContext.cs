using System;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Default timestamp behavior for sound classes.
    /// </summary>
    internal class SoundTimestampContext : IAudioReframer
    {
        /// <summary>
        /// -1 marks "not started yet"; the first call to GetNextTimestamp records the wall clock
        /// here and later calls measure elapsed time against it.
        /// </summary>
        private long StartTicks = -1;
        private int _TimestampResetInterval = 1000;
        /// <summary>
        /// -1 lets a reset accept any timestamp of 0 or more on the first pass through the
        /// collision loop.
        /// </summary>
        private long LastTimestamp = -1;
        private long NextTimestamp;

        /// <summary>
        /// Gets or sets a value indicating whether or not to disable timestamp resetting.
        /// </summary>
        public bool DisableTimestampReset { get; set; }

        /// <summary>
        /// Gets or sets the timestamp reset interval (wall clock difference required to reset).
        /// </summary>
        public int TimestampResetInterval
        {
            get { return this._TimestampResetInterval; }
            set { this._TimestampResetInterval = value; }
        }

        /// <summary>
        /// Gets or sets the condition to force a timestamp reset.
        /// </summary>
        public bool ForceTimestampReset { get; set; }

        /// <summary>
        /// Gets the next timestamp.  This is a method (instead of a property) because it 
        /// updates state and should probably not be called more than once per tick operation.
        /// </summary>
        /// <returns>The next audio timestamp.</returns>
        protected long GetNextTimestamp(int clockRate, double frameDuration)
        {
            try
            {
                // Read once up front because the finally block clears the flag, even if an
                // exception is thrown partway through.
                bool forceTimestampReset = this.ForceTimestampReset;
                long now = DateTime.UtcNow.Ticks;
                if (this.StartTicks == -1)
                {
                    this.StartTicks = now;
                }

                long timestamp = this.NextTimestamp;
                // Timestamp units per frame. For example, 20 ms at 48000 Hz gives 20 * 48000 /
                // 1000 = 960. A duration under one unit truncates to 0, and a reset would then
                // divide by zero in the modulo below.
                int timestampDuration = (int)(frameDuration * clockRate / Constants.MillisecondsPerSecond);

                if (!this.DisableTimestampReset)
                {
                    long duration = now - this.StartTicks;
                    // Converts the timestamp units handed out so far back into ticks, so they can
                    // be compared with the elapsed wall clock.
                    long pktDuration = (timestamp * Constants.TicksPerSecond / clockRate);
                    long diff = duration - pktDuration;

                    if (forceTimestampReset)
                    {
                        if (Log.IsInfoEnabled) Log.Info("Audio timestamp reset requested.");
                    }
                    else if (diff > (this.TimestampResetInterval * Constants.TicksPerMillisecond))
                    {
                        forceTimestampReset = true;
                        if (Log.IsInfoEnabled) Log.Info("Audio leap detected. Resetting timestamp using wall clock.");
                    }
                    if (forceTimestampReset)
                    {
                        // Rebuilds the timestamp from elapsed wall time and snaps it down to a
                        // frame boundary. For example, 1.03 s at 48000 Hz gives 49440, which
                        // becomes 48960.
                        timestamp = duration * clockRate / Constants.TicksPerSecond;
                        timestamp -= timestamp % timestampDuration;
                        // Keeps timestamps strictly increasing even when the wall clock value
                        // falls at or below the last one issued.
                        while (timestamp <= this.LastTimestamp)
                        {
                            timestamp += timestampDuration;
                        }
                    }
                }
                this.NextTimestamp = timestamp + timestampDuration;
                this.LastTimestamp = timestamp;
                // Wraps into the 32-bit RTP range only for the returned value. NextTimestamp and
                // LastTimestamp stay unwrapped, so the comparisons above keep working past 2^32.
                while (timestamp >= (long)0xffffffff + 1)
                {
                    timestamp -= (long)0xffffffff + 1;
                }
                return timestamp;
            }
            finally
            {
                this.ForceTimestampReset = false;
            }
        }

        private double _FrameDuration;
        public double FrameDuration
        {
            get { return _FrameDuration; }
            set
            {
                // A zero or negative duration would give a step of 0 or less and break the
                // arithmetic in GetNextTimestamp.
                if (value <= 0) throw new Exception("Frame duration must be greater than 0.");
                _FrameDuration = value;
            }
        }

        public SoundTimestampContext(double frameDuration)
        {
            this.FrameDuration = frameDuration;
        }
    }
}
