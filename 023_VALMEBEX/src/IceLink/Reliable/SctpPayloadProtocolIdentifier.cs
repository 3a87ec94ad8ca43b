namespace VALMEBEX.IceLink.Reliable {
	/// <summary>
	/// Represents a SCTP payload protocol identifier.
	/// </summary>
	internal enum SctpPayloadProtocolIdentifier {
		WebRtcDcep = 50,

		WebRtcString = 51,

		WebRtcBinary = 53,

		/// <summary>
		/// SCTP cannot carry an empty user message, so empty payloads get their own identifiers.
		/// </summary>
		WebRtcEmptyString = 56,

		WebRtcEmptyBinary = 57
	}
}
