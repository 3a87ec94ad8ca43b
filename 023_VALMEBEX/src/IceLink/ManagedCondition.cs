using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// ManagedCondition provides a generic mechanism for synchronizing threads
    /// using locks and condition variables. Calling <see cref="Halt()"/> method
    /// will temporarily release the lock allowing other threads to execute. 
    /// Another thread must call <see cref="Pulse()"/>/<see cref="PulseAll()"/> 
    /// to signal waiting thread(s) that the lock can be reacquired.
    /// </summary>
    [ComVisible(true)]
    public class ManagedCondition
    {
        /// <summary>
        /// As with Monitor, the caller must already hold the lock on this object (for example with
        /// lock(condition)), or these calls throw SynchronizationLockException.
        /// </summary>
        public void Halt()
        {
            System.Threading.Monitor.Wait(this);
        }

        public bool Halt(int millisecondsTimeout)
        {
            // This returns false when the timeout elapses before a pulse. The lock is reacquired
            // in either case.
            return System.Threading.Monitor.Wait(this, millisecondsTimeout);
        }

        public void Pulse()
        {
            System.Threading.Monitor.Pulse(this);
        }

        public void PulseAll()
        {
            System.Threading.Monitor.PulseAll(this);
        }
    }
}
