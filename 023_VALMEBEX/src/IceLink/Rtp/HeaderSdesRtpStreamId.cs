/*
 * Represents the RTP stream id header extension as a short source description. Elements built from
 * text or from parsed bytes are always given the one-byte form, and ParseBytes reuses the base
 * reader before wrapping its id and UTF-8 payload.
 */
namespace VALMEBEX.IceLink.Rtp
{
	internal class HeaderSdesRtpStreamId : HeaderShortSourceDescription
	{
		internal const string FormalName = "urn:ietf:params:rtp-hdrext:sdes:rtp-stream-id";

		public HeaderSdesRtpStreamId(string text)
			: base(HeaderExtensionType.SdesRtpStreamId, HeaderExtensionForm.OneByte, text)
		{
		}

		public HeaderSdesRtpStreamId(int id, byte[] textUtf8)
			: base(HeaderExtensionType.SdesRtpStreamId, HeaderExtensionForm.OneByte, id, textUtf8)
		{
		}

		public static HeaderSdesRtpStreamId ParseBytes(DataBuffer buf, int offset, HeaderExtensionForm form, out int bytesRead)
		{
			int id;
			byte[] textUtf8;
			ParseBytes(buf, offset, form, out bytesRead, out id, out textUtf8);
			return new HeaderSdesRtpStreamId(id, textUtf8);
		}
	}
}
