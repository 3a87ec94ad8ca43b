/*
 * Pairs outgoing control frames with a transport system timestamp.
 */
namespace VALMEBEX.IceLink.Rtp
{
	internal class OutboundRtcp
	{
		public MediaControlFrame[] Frames { get; set; }

		public long TransportSystemTimestamp { get; set; }

		public OutboundRtcp()
		{
		}
	}
}
