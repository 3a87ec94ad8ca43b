using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// The state of a <see cref="Connection" />.
	/// </summary>
	[ComVisible(true)]
	public enum ConnectionState
	{
		/// <summary>
		/// The secure connection is new.
		/// </summary>
		New = 1,

		/// <summary>
		/// The secure connection is initializing.
		/// </summary>
		Initializing = 2,

		/// <summary>
		/// The secure connection is connecting.
		/// </summary>
		Connecting = 3,

		/// <summary>
		/// The secure connection is connected.
		/// Secure communication may now occur.
		/// </summary>
		Connected = 4,

		/// <summary>
		/// The secure connection is failing.
		/// </summary>
		Failing = 5,

		/// <summary>
		/// The secure connection failed.
		/// </summary>
		Failed = 6,

		/// <summary>
		/// The secure connection is closing.
		/// </summary>
		Closing = 7,

		/// <summary>
		/// The secure connection is closed.
		/// </summary>
		Closed = 8
	}
}
