/*
 * COM-visible wrapper over System.Diagnostics.Stopwatch. It starts stopped, and Start after Stop
 * resumes accumulating ticks.
 */
using System.Runtime.InteropServices;

namespace VALMEBEX
{
    [ComVisible(true)]
    public class ManagedStopwatch
    {
        private System.Diagnostics.Stopwatch Stopwatch;

        /// <summary>
        /// Ticks per second, so ElapsedTicks / Frequency gives seconds.
        /// </summary>
        public static long Frequency { get { return System.Diagnostics.Stopwatch.Frequency; } }

        public long ElapsedTicks { get { return Stopwatch.ElapsedTicks; } }

        public ManagedStopwatch() { Stopwatch = new System.Diagnostics.Stopwatch(); }

        public void Start() { Stopwatch.Start(); }

        public void Stop() { Stopwatch.Stop(); }
    }
}
