/*
 * Hands log events from every logger instance to one shared background thread; all state is
 * static, so every tag shares one queue and one thread. DoQueueLogEvent starts the thread on first
 * use, enqueues the event and signals the loop. LogLoop drains the queue and then waits for the
 * next signal. Flush polls until the loop is idle and nothing is queued.
 */
namespace VALMEBEX.IceLink
{
    internal class AsyncLogger : AsyncLoggerBase
    {
        private static ManagedConcurrentQueue<LogEvent> _logQueue;
        private static ManagedThread _loopThread;
        private static ManagedAutoResetEvent _event;
        private static bool _logging;
        private static bool _threadRunning;
        private static AtomicMutex _threadLock;

        static AsyncLogger()
        {
            _logQueue = new ManagedConcurrentQueue<LogEvent>();
            _event = new ManagedAutoResetEvent();
            _loopThread = new ManagedThread(LogLoop);
            _threadLock = new AtomicMutex();
        }

        public AsyncLogger(string tag)
            : base(tag)
        {
        }

        protected override void DoQueueLogEvent(LogEvent logEvent)
        {
            // With no providers the event is dropped and the thread is never started.
            if (LogConfiguration.HasProviders)
            {
                // _threadRunning is checked again after taking the lock so that only one caller
                // starts the thread; a caller whose TryLock fails skips the start and just
                // enqueues.
                if (!_threadRunning && _threadLock.TryLock())
                {
                    if (!_threadRunning)
                    {
                        _threadRunning = true;
                        _loopThread.Start();
                    }
                    _threadLock.Release();
                }

                _logQueue.Enqueue(logEvent);
                // Signalling after the enqueue wakes LogLoop if it is blocked in WaitOne.
                _event.Set();
            }
        }

        public override void Flush()
        {
            while (_logging || !_logQueue.IsEmpty)
            {
                ManagedThread.Sleep(10);
            }
        }

        private static void LogLoop(ManagedThread thread)
        {
            while (_threadRunning)
            {
                // _logging stays true until the drain ends, so Flush keeps waiting after the last
                // event is dequeued but before ProcessLogEvent has returned.
                _logging = true;

                while (!_logQueue.IsEmpty)
                {
                    LogEvent logEvent = null;
                    if (_logQueue.TryDequeue(out logEvent))
                    {
                        ProcessLogEvent(logEvent);
                    }
                }

                _logging = false;

                _event.WaitOne();
            }
        }
    }
}
