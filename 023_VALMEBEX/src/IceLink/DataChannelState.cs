using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// The state of a data channel.
	/// </summary>
	[ComVisible(true)]
	public enum DataChannelState
	{
		/// <summary>
		/// The data channel is new.
		/// </summary>
		New = 1,

		/// <summary>
		/// The data channel is connecting.
		/// </summary>
		Connecting = 2,

		/// <summary>
		/// The data channel is connected.
		/// Data communication may now occur.
		/// </summary>
		Connected = 3,

		/// <summary>
		/// The data channel is closing.
		/// </summary>
		Closing = 4,

		/// <summary>
		/// The data channel is closed.
		/// </summary>
		Closed = 5,

		/// <summary>
		/// The data channel has failed.
		/// </summary>
		Failed = 6
	}
}
