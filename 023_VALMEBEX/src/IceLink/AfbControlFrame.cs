using System;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// A frame used to transport application-specific feedback.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public class AfbControlFrame : PayloadSpecificControlFrame
	{
		/// <summary>
		/// Registered RTCP packet type.
		/// </summary>
		public static int RegisteredFeedbackMessageType
		{
			get
			{
				return RegisteredFeedbackMessageTypes.AFB;
			}
		}

		/// <summary>
		/// Creates an instance of <c>AfbControlFrame</c>.
		/// </summary>
		public AfbControlFrame(DataBuffer buffer)
			: base(RegisteredFeedbackMessageType, buffer)
		{ }

		/// <summary>
		/// Creates an instance of <c>AfbControlFrame</c>.
		/// </summary>
		/// <param name="senderSynchronizationSource">The sender synchronization source.</param>
		/// <param name="mediaSynchronizationSource">The media synchronization source.</param>
		public AfbControlFrame(long senderSynchronizationSource, long mediaSynchronizationSource)
			: base(RegisteredFeedbackMessageType, senderSynchronizationSource, mediaSynchronizationSource)
		{
			// With no control information the payload is just the fixed feedback header.
			PayloadLengthWithPadding = FeedbackControlFrame.FixedPayloadHeaderLength;
		}

		/// <summary>
		/// Creates an instance of <c>AfbControlFrame</c>.
		/// </summary>
		/// <param name="senderSynchronizationSource">The sender synchronization source.</param>
		/// <param name="mediaSynchronizationSource">The media synchronization source.</param>
		/// <param name="feedbackControlInformation">Feedback control information, must be a multiple of 32 bits.</param>
		public AfbControlFrame(long senderSynchronizationSource, long mediaSynchronizationSource, DataBuffer feedbackControlInformation)
			: base(RegisteredFeedbackMessageType, senderSynchronizationSource, mediaSynchronizationSource, feedbackControlInformation)
		{
			// Checked after the base constructor has already copied the data, so an unaligned
			// buffer throws only once the base frame exists.
			if (feedbackControlInformation.Length % 4 != 0)
			{
				throw new Exception("Application-dependent data must have a length that is a multiple of 32 bits.");
			}
			// For example, 8 bytes of control information give a payload length of the fixed
			// header plus 8.
			PayloadLengthWithPadding = FeedbackControlFrame.FixedPayloadHeaderLength + feedbackControlInformation.Length;
		}
	}
}
