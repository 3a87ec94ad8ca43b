/*
 * Represents the repaired RTP stream id header extension, whose UTF-8 text payload is handled by
 * the shared short source description base. Both constructors fix the form to one-byte, and
 * ParseBytes delegates reading to the base and wraps the parsed id and bytes.
 */
namespace VALMEBEX.IceLink.Rtp
{
	internal class HeaderSdesRepairedRtpStreamId : HeaderShortSourceDescription
	{
		internal const string FormalName = "urn:ietf:params:rtp-hdrext:sdes:repaired-rtp-stream-id";

		public HeaderSdesRepairedRtpStreamId(string text)
			: base(HeaderExtensionType.SdesRepairedRtpStreamId, HeaderExtensionForm.OneByte, text)
		{
		}

		public HeaderSdesRepairedRtpStreamId(int id, byte[] textUtf8)
			: base(HeaderExtensionType.SdesRepairedRtpStreamId, HeaderExtensionForm.OneByte, id, textUtf8)
		{
		}

		public static HeaderSdesRepairedRtpStreamId ParseBytes(DataBuffer buf, int offset, HeaderExtensionForm form, out int bytesRead)
		{
			int id;
			byte[] textUtf8;
			ParseBytes(buf, offset, form, out bytesRead, out id, out textUtf8);
			return new HeaderSdesRepairedRtpStreamId(id, textUtf8);
		}
	}
}
