namespace VALMEBEX.IceLink.Reliable {
	/// <summary>
	/// Specifies the state of a reliable channel transport.
	/// </summary>
	internal enum TransportState {
		/// <summary>
		/// Uses Opening where the Dtls and Sctp TransportState enums use Connecting.
		/// </summary>
		New = 1,

		Opening = 2,

		Connected = 3,

		Closing = 4,

		Closed = 5,

		Failed = 6
	}
}
