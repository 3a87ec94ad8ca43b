namespace VALMEBEX.IceLink.Rtp {
	/// <summary>
	/// Represents a header extension type.
	/// </summary>
	internal enum HeaderExtensionType {
		AbsSendTime = 1,

		SdesRtpStreamId = 2,

		SdesRepairedRtpStreamId = 3,

		SdesMid = 4,

		/// <summary>
		/// Recognised types run 1 to 4; Unknown is set apart at 16.
		/// </summary>
		Unknown = 16
	}
}
