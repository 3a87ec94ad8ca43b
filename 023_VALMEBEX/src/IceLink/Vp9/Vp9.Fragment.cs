/*
 * Builds a VP9 fragment from one RTP packet: the payload becomes the buffer, the layer-frame start
 * flag marks First, and the RTP marker marks Last.
 */
namespace VALMEBEX.IceLink.Vp9
{
    /// <summary>
    /// Represents a VP9 fragment.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class Fragment : VideoFragment
    {
        public Fragment()
        {
        }

        public Fragment(RtpPacketHeader header, DataBuffer dataBuffer)
        {
            var packet = Packet.Wrap(dataBuffer);
            First = packet.StartOfLayerFrame;
            Last = header.Marker;
            Buffer = packet.Payload;
        }
    }
}
