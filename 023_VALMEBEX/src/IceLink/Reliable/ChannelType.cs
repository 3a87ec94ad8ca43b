namespace VALMEBEX.IceLink.Reliable {
	/// <summary>
	/// Specifies the type of a SCTP channel.
	/// </summary>
	internal enum ChannelType {
		/// <summary>
		/// Each ordered kind is followed by its unordered variant; values are not DCEP wire bytes.
		/// </summary>
		Reliable = 1,
		
		ReliableUnordered = 2,
		
		PartialReliableREXMIT = 3,
		
		PartialReliableREXMITUnordered = 4,
		
		PartialReliableTimed = 5,
		
		PartialReliableTimedUnordered = 6
	}
}
