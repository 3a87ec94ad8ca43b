/*
 * Runs a callback once, on a thread-pool timer thread, after a timeout set by Start, and lets Stop
 * cancel it beforehand. Start, Stop and the timer callback all serialise on TimerLock, and a
 * non-null Timer marks the timer as active. When the timer fires, the callback is invoked only if
 * the timer is still active at that moment, so a Stop that wins the race suppresses it. Only one
 * timing can run at a time.
 */
using System;
using System.Runtime.InteropServices;
using System.Threading;

namespace VALMEBEX {
    [ComVisible(true)]
    public class TimeoutTimer : BaseTimeoutTimer {
        private Timer Timer;
        private SingleAction<object> Callback;
        private object State;
        private int CurrentTimeout;
        private object TimerLock = new object();

        public TimeoutTimer(SingleAction<object> callback, object state) {
            Callback = callback;
            State    = state;
        }

        public override void Start(int timeout) {
            DoStart(timeout);
        }

        private void DoStart(int timeout) {
            lock (TimerLock) {
                if (Timer != null) {
                    throw new Exception("Timer is currently active.");
                }

                CurrentTimeout = timeout;
                // The original value is kept in CurrentTimeout so that a negative timeout still
                // fires immediately but is later treated as not invoking the callback.
                timeout        = MathAssistant.Max(0, timeout);

                // A period of Timeout.Infinite makes the timer fire only once.
                Timer = new Timer(TimerCallback, null, timeout, Timeout.Infinite);
            }
        }

        public override bool Stop() {
            return DoStop();
        }

        private bool DoStop() {
            lock (TimerLock) {
                if (Timer == null) {
                    return false;
                }

                Timer.Change(Timeout.Infinite, Timeout.Infinite);
                Timer.Dispose();
                Timer = null;

                return true;
            }
        }

        private void TimerCallback(object state) {
            bool  isStopped = false;

            lock (TimerLock) {
                if (CurrentTimeout >= 0) {
                    // Stop returns false if another Stop already cleared the timer, so only the
                    // path that actually deactivates it invokes the callback.
                    if (Stop()) {
                        isStopped = true;
                    }
                }
            }

            if (isStopped) {
                // The callback runs after TimerLock is released, so user code never holds the lock
                // and may call Start again.
                var callback = Callback;
                if (callback != null) {
                    callback(State);
                }
            }
        }
    }
}
