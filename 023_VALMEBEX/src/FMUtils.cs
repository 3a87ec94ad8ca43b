/*
 * Wraps one shared Randomizer instance behind a single lock so that several threads can draw
 * random values without racing on it. Also provides a mutable Int64 box and a thread wrapper that
 * runs a caller-supplied loop delegate. The loop runs either on a dedicated thread or on a
 * thread-pool work item, and the delegate receives the wrapper itself, so it can read State.
 */
using System;
using System.Threading;

namespace VALMEBEX
{
    // ReSharper disable once InconsistentNaming

    [System.Runtime.InteropServices.ComVisible(true)]
    public static class LockedRandomizer
    {
        private static readonly Randomizer Randomizer = new Randomizer();
        /// <summary>
        /// Every member takes this lock before touching the shared Randomizer, so calls from
        /// different threads run one at a time.
        /// </summary>
        private static readonly Object RandomLock = new Object();

        public static Int32 Next()
        {
            lock (RandomLock) return Randomizer.Next();
        }

        public static Int64 NextLong()
        {
            // Scales NextDouble by Int64.MaxValue and truncates toward zero, so 0.5 gives roughly
            // 4.6e18.
            lock (RandomLock) return (Int64)(Randomizer.NextDouble() * Int64.MaxValue);
        }

        public static Int32 Next(Int32 maxValue)
        {
            lock (RandomLock) return Randomizer.Next(maxValue);
        }

        public static Int32 Next(Int32 minValue, Int32 maxValue)
        {
            lock (RandomLock) return Randomizer.Next(minValue, maxValue);
        }

        public static void NextBytes(Byte[] buffer)
        {
            lock (RandomLock) Randomizer.NextBytes(buffer);
        }

        public static Double NextDouble()
        {
            lock (RandomLock) return Randomizer.NextDouble();
        }

        public static String RandomString(Int32 size)
        {
            lock (RandomLock) return Randomizer.RandomString(size);
        }
    }

    [System.Runtime.InteropServices.ComVisible(true)]
    public class LongHolder
    {
        public Int64 Value { get; set; }
        public LongHolder() { }

        public LongHolder(Int64 value)
        {
            Value = value;
        }
    }

    [System.Runtime.InteropServices.ComVisible(true)]
    public class ManagedThread
    {
        public Object State { get; set; }

        public Boolean IsBackground
        {
            // Without a dedicated thread the loop runs on the thread pool, whose threads are
            // background threads, so this reports true and the setter does nothing.
            get { return Thread == null || Thread.IsBackground; }
            set { if (Thread != null) Thread.IsBackground = value; }
        }

        private SingleAction<ManagedThread> Loop;
        private Thread Thread;

        public ManagedThread(SingleAction<ManagedThread> loop) : this(loop, false)
        {
        }

        public ManagedThread(SingleAction<ManagedThread> loop, Boolean shortLived)
        {
            Loop = loop;
            // Short-lived instances create no Thread, and Start then queues them to the thread
            // pool instead.
            if (!shortLived) Thread = new Thread(ThreadCallback);
        }

        private void ThreadCallback()
        {
            Loop(this);
        }

        /// <summary>
        /// The object parameter exists only to match the WaitCallback signature that
        /// QueueUserWorkItem requires.
        /// </summary>
        private void ThreadCallbackWithState(Object unused)
        {
            Loop(this);
        }

        public void Start()
        {
            // A dedicated Thread can be started once, so a second call throws
            // ThreadStateException, while pooled instances queue another run on each call.
            if (Thread != null) Thread.Start();
            else ThreadPool.QueueUserWorkItem(ThreadCallbackWithState);
        }

        public void LoopBegin()
        {
        }

        public void LoopEnd()
        {
        }

        public static void Sleep(Int32 millisecondsTimeout)
        {
            Thread.Sleep(millisecondsTimeout);
        }

        public static String CurrentThreadId()
        {
            return Thread.CurrentThread.ManagedThreadId.ToString();
        }
    }
}
