namespace VALMEBEX.IceLink.Ice {
	/// <summary>
	/// Specifies the state of an ICE transport.
	/// </summary>
	internal enum TransportState {
		/// <summary>
		/// The transport is new.
		/// </summary>
		New = 1,
		
		/// <summary>
		/// The transport is checking.
		/// </summary>
		Checking = 2,
		
		/// <summary>
		/// The transport is connected.
		/// </summary>
		Connected = 3,
		
		/// <summary>
		/// The transport is disconnected.
		/// </summary>
		Disconnected = 4,
		
		/// <summary>
		/// The transport is closed.
		/// </summary>
		Closed = 5,
		
		/// <summary>
		/// The transport is failed.
		/// </summary>
		Failed = 6
	}
}
