/*
 * Wraps System.Diagnostics.Stopwatch to report elapsed time. It converts raw stopwatch ticks into
 * Constants.TicksPerSecond units and also provides a UTC-based timestamp.
 */
using System;
using System.Diagnostics;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    [ComVisible(true)]
    public class ManagedStopwatch
    {
        private Stopwatch Stopwatch;

        public virtual long ElapsedTicks
        {
            get
            {
                // Dividing raw ticks by Stopwatch.Frequency gives seconds, which are scaled to
                // TicksPerSecond and rounded. For example, 5,000,000 raw ticks at a frequency of
                // 10,000,000 is 0.5 s, or half of TicksPerSecond.
                return (long) MathAssistant.Round((double) this.Stopwatch.ElapsedTicks / System.Diagnostics.Stopwatch.Frequency * Constants.TicksPerSecond);
            }
        }

        public virtual long ElapsedMilliseconds
        {
            get
            {
                return Stopwatch.ElapsedMilliseconds;
            }
        }

        public static long GetTimestamp()
        {
            // Returns UTC DateTime ticks minus a fixed offset.
            return DateTime.UtcNow.Ticks - 599266080000000000L;
        }

        public ManagedStopwatch()
        {
            Stopwatch = new Stopwatch();
        }

        public virtual void Start()
        {
            Stopwatch.Start();
        }

        public virtual void Stop()
        {
            Stopwatch.Stop();
        }

        /// <summary>
        /// Stops, resets, and starts the stop watch.
        /// </summary>
        public virtual void Restart()
        {
            // Restart replaces the Stopwatch instance instead of resetting it, so elapsed time
            // starts again from zero.
            Stopwatch = new Stopwatch();
            Stopwatch.Start();
        }
    }
}
