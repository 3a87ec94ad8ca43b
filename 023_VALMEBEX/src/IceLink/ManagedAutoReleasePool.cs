using System.Collections.Concurrent;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink {
	/// <summary>
	/// Managed auto release.
	/// </summary>
	[ComVisible(true)]
	public class ManagedAutoReleasePool {
		

		/// <summary>
		/// Loop begin.
		/// </summary>
		public void LoopBegin() {

		}

		/// <summary>
		/// Loop end.
		/// </summary>
		public void LoopEnd() {
			
		}
	}
}
