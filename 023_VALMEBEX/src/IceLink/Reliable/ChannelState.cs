namespace VALMEBEX.IceLink.Reliable {
	/// <summary>
	/// Specifies the state of a reliable channel.
	/// </summary>
	internal enum ChannelState {
		/// <summary>
		/// Numbers match Reliable.TransportState one to one, with Open in place of Connected.
		/// </summary>
		New = 1,

		Opening = 2,

		Open = 3,

		Closing = 4,

		Closed = 5,

		Failed = 6
	}
}
