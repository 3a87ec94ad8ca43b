using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// Transport-layer feedback (RTPFB, RFC 4585 6.2): the frame type is chosen by its feedback
	/// message type, the payload type is always 205.
	/// </summary>
	[ComVisible(true)]
	public abstract class RtpControlFrame : FeedbackControlFrame
	{
		public static new int RegisteredPayloadType
		{
			get { return 205; }
		}

		public RtpControlFrame(int feedbackMessageType)
			: base(feedbackMessageType, RegisteredPayloadType)
		{ }

		public RtpControlFrame(int feedbackMessageType, DataBuffer buffer)
			: base(feedbackMessageType, RegisteredPayloadType, buffer)
		{ }
	}
}
