using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// A Picture Loss Indicator (PLI) control frame. This frame is used to request a Key Frame
	/// from a media source. There is no further controlling information.
	/// </summary>
	[ComVisible(true)]
	public class PliControlFrame : PayloadSpecificControlFrame
	{
		/// <summary>
		/// IANA feedback message type assigned to a Picture Loss Indicator (PLI) control frame. This value is 1.
		/// </summary>
		public static new int RegisteredFeedbackMessageType
		{
			// The feedback message type is what distinguishes PLI from other payload-specific
			// frames here, such as REMB with 15.
			get { return 1; }
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="PliControlFrame"/> class.
		/// </summary>
		public PliControlFrame() : base(RegisteredFeedbackMessageType) { }

		/// <summary>
		/// Initializes a new instance of the <see cref="PliControlFrame"/> class.
		/// </summary>
		/// <param name="buffer">Buffer of the control frame.</param>
		public PliControlFrame(DataBuffer buffer) : base(RegisteredFeedbackMessageType, buffer) { }
	}
}
