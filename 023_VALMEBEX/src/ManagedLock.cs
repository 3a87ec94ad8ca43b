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
	public class ManagedLock
	{
		object _Lock = new object();
		
		public void Lock()
		{
			Monitor.Enter(_Lock);
		}

		public void Unlock()
		{
			Monitor.Exit(_Lock);
		}
	}
}
