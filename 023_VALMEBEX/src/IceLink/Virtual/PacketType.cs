namespace VALMEBEX.IceLink.Virtual {
	/// <summary>
	/// Represents a packet type.
	/// </summary>
	internal enum PacketType {
		Data = 1,
		
		/// <summary>
		/// Each request type is followed by its acknowledgement type.
		/// </summary>
		DataAck = 2,

		Connect = 3,

		ConnectAck = 4
	}
}
