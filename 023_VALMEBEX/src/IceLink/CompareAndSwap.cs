using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// Provides a utility to safely set a value without using
	/// class-level locking.
	/// </summary>
	/// <threadsafety static="true" instance="true" />
	/// <module name="System" />
	[ComVisible(true)]
	public class CompareAndSwap
	{
	}
}
