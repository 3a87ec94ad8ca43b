namespace VALMEBEX.IceLink.Reliable {
	/// <summary>
	/// Specifies the priority that a message should be sent with.
	/// </summary>
	internal class ReliableChannelPriority {

		// same as SCTP priorities
		/// <summary>Default priority.</summary>
		public const short BelowNormalPriority = 128;
		public const short NormalPriority = 256;
		/// <summary>Interactive messages.</summary>
		public const short HighPriority = 512;
		/// <summary>Signaling messages.</summary>
		public const short ExtraHighPriority = 1024;
	}
}
