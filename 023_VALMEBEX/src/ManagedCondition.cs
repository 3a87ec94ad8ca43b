using System.Security;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Threading;
using System.Net.Sockets;
using System.Runtime.InteropServices;

namespace VALMEBEX
{
#if !Xamarin
	[ComVisible(true)]
#endif
	public class ManagedCondition
	{
		public void Halt()
		{
			Monitor.Wait(this);
		}

		public void Halt(int millisecondsTimeout)
		{
			Monitor.Wait(this, millisecondsTimeout);
		}

		public void Pulse()
		{
			Monitor.Pulse(this);
		}

		public void PulseAll()
		{
			Monitor.PulseAll(this);
		}
	}
}
