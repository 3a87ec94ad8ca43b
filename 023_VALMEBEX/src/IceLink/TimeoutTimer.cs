using System;
using System.Threading;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Represents a timer that expires after a timeout value.
    /// </summary>
    /// <remarks>
    /// This class can be used to manage timeouts around potentially
    /// hung events, such as network timeouts.
    /// </remarks>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class TimeoutTimer : ITimeoutTimer
    {
        #region Fields

        private System.Threading.Timer Timer;
        private Action1<object> Callback;
        private object State;
        private int CurrentTimeout;
        private object TimerLock = new object();

        #endregion

        #region Constructors

        /// <summary>
        /// Constructs an instance of <c>TimeoutTimer</c>.
        /// </summary>
        /// <param name="callback">
        /// The callback to execute when the timeout expires.
        /// </param>
        /// <param name="state">State to pass to the callback.</param>
        /// <remarks>
        /// This class is non-starting. Call <see
        /// cref="TimeoutTimer.Start" /> to start it.
        /// </remarks>
        public TimeoutTimer(Action1<object> callback, object state)
            : base()
        {
            Callback = callback;
            State = state;
        }

        #endregion

        #region Business

        /// <summary>
        /// Starts the timer.
        /// </summary>
        public void Start(int timeout)
        {
            lock (TimerLock)
            {
                // A timer can be started again only after Stop has run or it has expired.
                if (Timer != null)
                {
                    throw new Exception("Timer is currently active.");
                }

                CurrentTimeout = timeout;

                timeout = MathAssistant.Max(0, timeout);

                // A period of -1 makes this a one-shot timer. A negative timeout is clamped to 0
                // and fires at once, but CurrentTimeout keeps the raw value, so TimerCallback then
                // skips the callback.
                Timer = new System.Threading.Timer(TimerCallback, null, timeout, -1);
            }
        }

        /// <summary>
        /// Stops the timer.
        /// </summary>
        public bool Stop()
        {
            // Whichever of Stop and TimerCallback takes the lock first wins. Callers use a true
            // result to mean they now own the outcome and the timeout callback will not run.
            lock (TimerLock)
            {
                if (Timer == null)
                {
                    return false;
                }

                // The timer is disarmed before disposal, so a tick already queued finds Timer null
                // and returns without calling back.
                Timer.Change(-1, -1);
                Timer.Dispose();
                Timer = null;

                return true;
            }
        }

        private void TimerCallback(object state)
        {
            bool expired = false;
            lock (TimerLock)
            {
                // Stop() is called while TimerLock is held; that works only because Monitor locks
                // are re-entrant on the same thread.
                if (CurrentTimeout >= 0) // make sure stop hasn't been called
                {
                    // Stop() returns false once a caller has stopped the timer first, so the
                    // callback fires at most once and never after a successful Stop.
                    if (Stop())
                    {
                        expired = true;
                    }
                }
            }

            if (expired)
            {
                var callback = Callback;
                if (callback != null)
                {
                    callback(State);
                }
            }
        }

        #endregion
    }
}
