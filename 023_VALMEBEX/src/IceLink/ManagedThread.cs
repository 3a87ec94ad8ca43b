using System.Runtime.InteropServices;
using System.Threading;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Defines an auto-released thread.
    /// </summary>
    [ComVisible(true)]
    public class ManagedThread
    {
        /// <summary>
        /// The thread loop.
        /// </summary>
        private Action1<ManagedThread> Loop;

        /// <summary>
        /// An auto-release pool used in every iteration of the thread loop.
        /// </summary>
        private ManagedAutoReleasePool Pool;

        /// <summary>
        /// The backing thread.
        /// </summary>
        private Thread Thread;

        /// <summary>
        /// Gets a long denoting the unique identifier for the currently executing thread.
        /// </summary>
        public static long CurrentThreadId
        {
            get
            {
                return Thread.CurrentThread.ManagedThreadId;
            }
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="ManagedThread" /> class.
        /// </summary>
        /// <param name="loop">The loop.</param>
        public ManagedThread(Action1<ManagedThread> loop)
        {
            this.Loop = loop;
            this.Pool = new ManagedAutoReleasePool();
            // The thread runs the loop callback once, and the callback does its own looping. The
            // thread is a background thread, so it does not keep the process alive.
            this.Thread = new Thread(
                () =>
                {
                    this.Loop(this);
                })
                {
                    IsBackground = true
                };
        }

        public static void Dispatch(Action0 action)
        {
            // Queued to the thread pool. Exceptions in the action are not caught here.
            ThreadPool.QueueUserWorkItem((unused) => action());
        }

        /// <summary>
        /// Starts the thread.
        /// </summary>
        public void Start()
        {
            this.Thread.Start();
        }

        /// <summary>
        /// Marks the beginning of a thread iteration inside the thread loop.
        /// </summary>
        public void LoopBegin()
        {
            // Calls must pair with LoopEnd in each iteration, because both delegate to the same
            // pool.
            this.Pool.LoopBegin();
        }

        /// <summary>
        /// Marks the end of a thread iteration inside the thread loop.
        /// </summary>
        public void LoopEnd()
        {
            this.Pool.LoopEnd();
        }

        /// <summary>
        /// Sleeps for the specified amount of time.
        /// </summary>
        /// <param name="millisecondsTimeout">The time to sleep in milliseconds.</param>
        public static void Sleep(int millisecondsTimeout)
        {
            Thread.Sleep(millisecondsTimeout);
        }
    }
}
