using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Represents a lock for preventing interference between two threads. Use the Lock command when
    /// a particular thread is unable to continue execution until it reaches a critical section.
    /// </summary>
    [ComVisible(true)]
    public class ManagedLock
    {
        private object _Lock = new object();

        /// <summary>
        /// Attempts to acquire a lock and locks the current thread.
        /// </summary>
        public void Lock()
        {
            // Every Lock must be paired with an Unlock on the same thread, because Monitor.Exit
            // throws when the thread does not own the lock. The lock is reentrant.
            System.Threading.Monitor.Enter(_Lock);
        }

        /// <summary>
        /// Releases a lock and unlocks the current thread.
        /// </summary>
        public void Unlock()
        {
            System.Threading.Monitor.Exit(_Lock);
        }
    }
}
