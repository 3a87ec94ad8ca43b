namespace VALMEBEX.IceLink {
	/// <summary>
	/// Specifies the state of a media stream.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public enum StreamState {
		/// <summary>
		/// Specifies a new stream.
		/// </summary>
		New = 1,

		/// <summary>
		/// Specifies a stream that is initializing its internal transport and codecs.
		/// </summary>
		Initializing = 2,

		/// <summary>
		/// Specifies a stream that is connecting with the remote peer.
		/// </summary>
		Connecting = 3,

		/// <summary>
		/// Specifies a stream that is connected with the remote peer.
		/// </summary>
		Connected = 4,

		/// <summary>
		/// Specifies a stream that lost connectivity with the remote peer.
		/// </summary>
		Failing = 5,

		/// <summary>
		/// Specifies a stream that failed to connect with the remote peer.
		/// </summary>
		Failed = 6,

		/// <summary>
		/// Specifies a stream that is closing.
		/// </summary>
		Closing = 7,

		/// <summary>
		/// Specifies a closed stream.
		/// </summary>
		Closed = 8
	}
}
