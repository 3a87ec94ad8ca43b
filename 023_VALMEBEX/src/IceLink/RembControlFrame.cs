using System;
using System.Linq;
using System.Text;
using System.Runtime.InteropServices;
using VALMEBEX.IceLink;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// A REMB control frame.
	/// </summary>
	[ComVisible(true)]
	public class RembControlFrame : PayloadSpecificControlFrame
	{
		/// <summary>
		/// IANA feedback message type assigned to an REMB control frame. This value is 15.
		/// </summary>
		public static new int RegisteredFeedbackMessageType
		{
			get { return 15; }
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="RembControlFrame"/> class.
		/// <remarks>Bitrate is broken out into a 6-bit exponent and a 18-bit unsigned mantissa.</remarks>
		/// </summary>
		/// <param name="bitrate">Bitrate to be signaled to the sender.</param>
		/// <param name="ssrcEntries">Array of identifiers that are sent the bitrate signal.</param>
		public RembControlFrame(long bitrate, long[] ssrcEntries)
			: this(DataBuffer.Allocate(GetRequiredBufferSize(ssrcEntries.Length)))
		{
			// Layout after FeedbackControlInformationOffset: a 4-byte identifier at +0, a 1-byte
			// SSRC count at +4, the bitrate at +5 to +7, then 4 bytes per SSRC from +8.
			byte[] remb = { 0x52, 0x45, 0x4d, 0x42 };
			this.DataBuffer.WriteBytes(remb, FeedbackControlInformationOffset);
			// The count field is one byte wide.
			this.DataBuffer.Write8(ssrcEntries.Length, FeedbackControlInformationOffset + 4);

			int exponent = 0;
			// Picks the smallest exponent that lets the bitrate fit in an 18-bit mantissa (at most
			// 0x3ffff = 262143). For 1,000,000 bps, the exponent is 2 and the mantissa is 250000,
			// which decodes back to 1,000,000. Low bits that are shifted out are lost, so
			// 1,000,003 also decodes as 1,000,000.
			for (int i = 0; i < 64; i++)
			{
				if (bitrate <= 0x3ffff << i)
				{
					exponent = i;
					break;
				}
			}

			int mantissa = (int)bitrate >> exponent;

			// The 6-bit exponent and 18-bit mantissa share the three bytes starting at +5, with
			// the exponent in the top bits.
			this.DataBuffer.Write6(exponent, FeedbackControlInformationOffset + 5, 0);
			this.DataBuffer.Write18(mantissa, FeedbackControlInformationOffset + 5, 6);

			int offsetAdjust = 0;
			for (int i = 0; i < ssrcEntries.Length; i++)
			{
				this.DataBuffer.Write32(ssrcEntries[i], FeedbackControlInformationOffset + 8 + offsetAdjust);
				offsetAdjust += 4;
			}
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="RembControlFrame"/> class.
		/// </summary>
		/// <param name="buffer">Buffer of the control frame.</param>
		public RembControlFrame(DataBuffer buffer)
			: base(RegisteredFeedbackMessageType, buffer)
		{ }

		/// <summary>
		/// Gets bitrate signaled to the sender.
		/// </summary>
		internal long Bitrate
		{
			// Reverses the encoding: mantissa shifted left by exponent. The result is a multiple
			// of 2^exponent, not necessarily the value passed to the constructor.
			get { return BitrateMantissa << BitrateExponent; }
		}

		/// <summary>
		/// Gets the 6-bit exponent from the 16-bit reserved field of the control frame.
		/// </summary>
		/// <value>The 6-bit exponent from the 16-bit reserved field of the control frame.</value>
		public int BitrateExponent
		{
			get { return this.DataBuffer.Read6(FeedbackControlInformationOffset + 5, 0); }
			set { this.DataBuffer.Write6(value, FeedbackControlInformationOffset + 5, 0); }
		}

		/// <summary>
		/// Gets the 18-bit mantissa from the 16-bit reserved field of the control frame.
		/// </summary>
		/// <value>The 18-bit mantissa from the 16-bit reserved field of the control frame.</value>
		public int BitrateMantissa
		{
			get { return this.DataBuffer.Read18(FeedbackControlInformationOffset + 5, 6); }
			set { this.DataBuffer.Write18(value, FeedbackControlInformationOffset + 5, 6); }
		}

		/// <summary>
		/// Gets the SSRC identifiers in the control frame.
		/// </summary>
		/// <value>The SSRC identifiers in the control frame.</value>
		public long[] SsrcEntries
		{
			get
			{
				// The count byte decides how many entries are read, and the buffer is reparsed on
				// every access.
				int length = this.DataBuffer.Read8(FeedbackControlInformationOffset + 4);
				long[] entries = new long[length];
				int offset = FeedbackControlInformationOffset + 8;
				for (int i = 0; i < length; i++)
				{
					entries[i] = this.DataBuffer.Read32(offset);
					offset += 4;
				}
				return entries;
			}
			set
			{
				long[] entries = value;
				// null is treated as an empty list.
				if (value == null)
					entries = new long[0];
				// The buffer is resized and the count rewritten only when the number of entries
				// changes. Otherwise, the entries are overwritten in place.
				if (this.DataBuffer.Read8(FeedbackControlInformationOffset + 4) != entries.Length)
				{
					this.DataBuffer.Resize(GetRequiredBufferSize(entries.Length));
					this.DataBuffer.Write8(entries.Length, FeedbackControlInformationOffset + 4);
				}
				int offset = FeedbackControlInformationOffset + 8;
				for (int i = 0; i < entries.Length; i++)
				{
					this.DataBuffer.Write32(entries[i], offset);
					offset += 4;
				}
			}
		}

		private static int GetRequiredBufferSize(int entryCount)
		{
			// Fixed headers, plus 8 bytes for the identifier, count and bitrate, plus 4 bytes per
			// SSRC. For example, 3 SSRCs need 20 bytes after the headers.
			return MediaControlFrame.FixedHeaderLength + FeedbackControlFrame.FixedPayloadHeaderLength + 8 + (entryCount * 4);
		}

		/// <summary>
		/// Get a description of this control frame.
		/// </summary>
		/// <returns>
		/// A string representation of this object.
		/// </returns>
		public override string ToString()
		{
			StringBuilder sb = new StringBuilder();
			sb.Append("REMB Frame. SSRC(s): ");
			string ssrcs = "";
			// Each use of SsrcEntries reparses the buffer. The trailing ", " is trimmed after the
			// loop.
			if (this.SsrcEntries.Length > 0)
			{
				foreach (long ssrc in this.SsrcEntries)
				{
					ssrcs += ssrc.ToString() + ", ";
				}
				ssrcs = ssrcs.Substring(0, ssrcs.Length - 2);
			}
			else
			{
				ssrcs = "N/A";
			}
			sb.Append(ssrcs + ". Bitrate: ");
			long bitrate = this.Bitrate;
			if (bitrate >= -1)
			{
				sb.Append(bitrate.ToString() + " bps.");
			}
			else
			{
				sb.Append("N/A.");
			}
			return sb.ToString();
		}
	}
}
