using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// Base class for all Payload Specific control frames. The <see cref="PliControlFrame"/> is an example
	/// of a Payload Specific control frame that can be used to request a Key Frame. The content of these
	/// frames is payload-specific, hence the name of this class.
	/// </summary>
	[ComVisible(true)]
	public abstract class PayloadSpecificControlFrame : FeedbackControlFrame
	{
		/// <summary>
		/// IANA payload type for a <see cref="PayloadSpecificControlFrame"/>.
		/// </summary>
		public static new int RegisteredPayloadType
		{
			// Every constructor passes this payload type to the base, so a subclass chooses only
			// its feedback message type. The static "new" hides the base member rather than
			// overriding it.
			get { return 206; }
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="PayloadSpecificControlFrame"/> class.
		/// </summary>
		/// <param name="feedbackMessageType">Type of the feedback message.</param>
		public PayloadSpecificControlFrame(int feedbackMessageType)
			: base(feedbackMessageType, RegisteredPayloadType)
		{ }

		/// <summary>
		/// Initializes a new instance of the <see cref="PayloadSpecificControlFrame"/> class.
		/// </summary>
		/// <param name="feedbackMessageType">Type of the feedback message.</param>
		/// <param name="buffer">Buffer of the control frame.</param>
		public PayloadSpecificControlFrame(int feedbackMessageType, DataBuffer buffer)
			: base(feedbackMessageType, RegisteredPayloadType, buffer)
		{ }

		/// <summary>
		/// Initializes a new instance of the <see cref="PayloadSpecificControlFrame"/> class.
		/// </summary>
		/// <param name="feedbackMessageType">Type of the feedback message.</param>
		/// <param name="senderSynchronizationSource">Sender synchronization source of the control frame.</param>
		/// <param name="mediaSynchronizationSource">Media synchronization source of the control frame.</param>
		public PayloadSpecificControlFrame(int feedbackMessageType, long senderSynchronizationSource, long mediaSynchronizationSource)
			: base(feedbackMessageType, RegisteredPayloadType, senderSynchronizationSource, mediaSynchronizationSource)
		{ }

		/// <summary>
		/// Initializes a new instance of the <see cref="PayloadSpecificControlFrame"/> class.
		/// </summary>
		/// <param name="feedbackMessageType">Type of the feedback message.</param>
		/// <param name="senderSynchronizationSource">Sender synchronization source of the control frame.</param>
		/// <param name="mediaSynchronizationSource">Media synchronization source of the control frame.</param>
		/// <param name="feedbackControlInformation">Feedback control information of the control frame.</param>
		public PayloadSpecificControlFrame(int feedbackMessageType, long senderSynchronizationSource, long mediaSynchronizationSource, DataBuffer feedbackControlInformation)
			: base(feedbackMessageType, RegisteredPayloadType, senderSynchronizationSource, mediaSynchronizationSource, feedbackControlInformation)
		{ }
	}
}
