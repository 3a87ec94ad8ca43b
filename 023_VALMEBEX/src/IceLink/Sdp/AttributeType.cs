/*
 * Numeric identifiers for each kind of SDP attribute this library models, from direction through
 * ICE, RTP, RTCP and SCTP attributes to grouping and simulcast.
 */
namespace VALMEBEX.IceLink.Sdp {
	/// <summary>
	/// Represents the type of an attribute.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public enum AttributeType {
		/// <summary>
		/// UnknownAttribute has a large value far above the known range of 1 to 40, so it cannot
		/// clash with any known type.
		/// </summary>
		UnknownAttribute = 999666,
		DirectionAttribute = 1,
		CategoryAttribute = 2,
		CharacterSetAttribute = 3,
		ConferenceTypeAttribute = 4,
		CryptoAttribute = 5,
		FormatParametersAttribute = 6,
		FrameRateAttribute = 7,
		KeywordsAttribute = 8,
		LanguageAttribute = 9,
		MaxPacketTimeAttribute = 10,
		OrientationAttribute = 11,
		PacketTimeAttribute = 12,
		QualityAttribute = 13,
		SdpLanguageAttribute = 14,
		SetupAttribute = 15,
		ToolAttribute = 16,
		MediaStreamIdSemanticAttribute = 17,
		MediaStreamIdAttribute = 18,
		/// <summary>
		/// BundleOnlyAttribute is declared here but has value 40, the highest; the explicit values
		/// are independent of declaration order.
		/// </summary>
		BundleOnlyAttribute = 40,
		IceCandidateAttribute = 19,
		IceFingerprintAttribute = 20,
		IceLiteAttribute = 21,
		IceMismatchAttribute = 22,
		IceOptionsAttribute = 23,
		IcePasswordAttribute = 24,
		IceUfragAttribute = 25,
		IceRemoteCandidatesAttribute = 26,
		RtpMapAttribute = 27,
		RtpSsrcAttribute = 28,
		RtpExtMapAttribute = 29,
		RtcpAttribute = 30,
		RtcpFeedbackAttribute = 31,
		RtcpMuxAttribute = 32,
		SctpPortAttribute = 33,
		SctpMapAttribute = 34,
		SctpMaxMessageSizeAttribute = 35,
		GroupAttribute = 36,
		RtpRidAttribute = 37,
		SimulcastAttribute = 38,
		RtpSsrcGroupAttribute = 39
	};
}
