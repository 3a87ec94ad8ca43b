using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// The states a future may be in.
	/// </summary>
	[ComVisible(true)]
	public enum FutureState
	{
		/// <summary>
		/// The future is pending, meaning it doesn't have a value yet.
		/// </summary>
		Pending = 1,

		/// <summary>
		/// The future is resolved, meaning it has a value available.
		/// </summary>
		Resolved = 2,

		/// <summary>
		/// The future is rejected, meaning it ended up in a failure state.
		/// </summary>
		Rejected = 3
	}
}
