/*
 * Wraps an AutoResetEvent that starts unsignaled. Each Set releases one waiter, and the event then
 * resets itself.
 */
namespace VALMEBEX.IceLink
{
	[System.Runtime.InteropServices.ComVisible(true)]
	public class ManagedAutoResetEvent
	{
		System.Threading.AutoResetEvent _resetEvent;
		public ManagedAutoResetEvent()
		{
			_resetEvent = new System.Threading.AutoResetEvent(false);
		}
		public void WaitOne()
		{
			_resetEvent.WaitOne();
		}
		public bool WaitOne(int millisecondsTimeout)
		{
			// Returns false if the timeout passes without a Set.
			bool signaled = _resetEvent.WaitOne(millisecondsTimeout);
			return signaled;
		}
		public void Set()
		{
			_resetEvent.Set();
		}
	}
}
