/*
 * Binds the generic RTP transport to video: the constructor passes StreamType.Video to the base,
 * and the overrides create VideoFrame arrays and wrap received payloads in video frames.
 */
namespace VALMEBEX.IceLink.Rtp
{
    internal class VideoTransport : Transport<VideoFrame, VideoBuffer, VideoBufferCollection, VideoFormat, VideoFormatCollection>
    {
        public VideoTransport(object lockObject, NackConfig nackConfig, RedFecConfig redFecConfig, JitterConfig jitterConfig, bool disableAutomaticReports, IceLink.Transport rtpTransport, IceLink.Transport rtcpTransport, long maxReceiveBitrate)
            : base(lockObject, StreamType.Video, nackConfig, redFecConfig, jitterConfig, disableAutomaticReports, rtpTransport, rtcpTransport, maxReceiveBitrate)
        {
        }

        public override VideoFrame[] CreateFrameArray(int size)
        {
            return new VideoFrame[size];
        }

        public override VideoFrame CreateFrame(RtpPacketHeader header, DataBuffer payload, VideoFormat format)
        {
            // Packetized formats get a PacketizedVideoBuffer that keeps the RTP header; others get
            // a plain VideoBuffer without it.
            return new VideoFrame(format.IsPacketized ? (VideoBuffer)new PacketizedVideoBuffer(-1, -1, payload, format, header) : new VideoBuffer(-1, -1, payload, format));
        }
    }
}
