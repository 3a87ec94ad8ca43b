using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// An RTCP goodbye (BYE) control frame (RFC 3550 6.6).
	/// </summary>
	[ComVisible(true)]
	public class ByeControlFrame : MediaControlFrame
	{
		/// <summary>
		/// The registered payload type (PT) of the BYE control frame.
		/// </summary>
		public static int RegisteredPayloadType { get { return RegisteredPayloadTypes.BYE; } }

		/// <summary>
		/// Initializes a new instance of the <see cref="ByeControlFrame" /> class using the specified buffer.
		/// </summary>
		public ByeControlFrame(DataBuffer buffer)
			: base(buffer)
		{
			PayloadType = RegisteredPayloadType;
		}

		/// <summary>
		/// The synchronization sources that are leaving: the source count in the header is
		/// followed by one 32-bit SSRC each.
		/// </summary>
		public long[] Sources
		{
			get
			{
				var buffer = DataBuffer;
				var count = Byte1Last5Bits;
				if (MediaControlFrame.FixedHeaderLength + count * 4 > buffer.Length)
				{
					count = (buffer.Length - MediaControlFrame.FixedHeaderLength) / 4;
				}
				var sources = new long[count];
				for (var i = 0; i < count; i++)
				{
					sources[i] = buffer.Read32(MediaControlFrame.FixedHeaderLength + i * 4);
				}
				return sources;
			}
		}
	}

	/// <summary>
	/// RTCP packet types (RFC 3550 12.1).
	/// </summary>
	internal static class RegisteredPayloadTypes
	{
		public const int BYE = 203;
		public const int APP = 204;
	}

	/// <summary>
	/// Payload-specific feedback message types (RFC 4585 6.3).
	/// </summary>
	internal static class RegisteredFeedbackMessageTypes
	{
		/// <summary>Application layer feedback.</summary>
		public const int AFB = 15;
	}
}
