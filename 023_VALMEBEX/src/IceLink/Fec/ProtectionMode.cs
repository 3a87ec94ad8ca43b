namespace VALMEBEX.IceLink.Fec {
	/// <summary>
	/// Represents a protection mode.
	/// </summary>
	internal enum ProtectionMode {
		/// <summary>
		/// Starts at 1, so a zero-initialised mode matches no member.
		/// </summary>
		NoOverlap = 1,

		Overlap = 2,

		BiasFirstPacket = 3
	}
}
