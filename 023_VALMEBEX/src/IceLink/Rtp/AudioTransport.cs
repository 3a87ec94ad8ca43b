/*
 * Specializes the generic RTP transport for audio by overriding its factory methods, so frames and
 * frame arrays built from RTP packets are audio frames. The chosen buffer type depends on whether
 * the audio format is packetized.
 */
namespace VALMEBEX.IceLink.Rtp
{
    internal class AudioTransport :
        Transport<AudioFrame, AudioBuffer, AudioBufferCollection, AudioFormat, AudioFormatCollection>
    {
        #region Constructors

        public AudioTransport(object lockObject, NackConfig nackConfig, RedFecConfig redFecConfig, JitterConfig jitterConfig, bool disableAutomaticReports, VALMEBEX.IceLink.Transport rtpTransport, VALMEBEX.IceLink.Transport rtcpTransport, long maxReceiveBitrate)
            : base(lockObject, StreamType.Audio, nackConfig, redFecConfig, jitterConfig, disableAutomaticReports, rtpTransport, rtcpTransport, maxReceiveBitrate)
        {
        }

        #endregion

        #region Overrides

        public override AudioFrame[] CreateFrameArray(int size)
        {
            return new AudioFrame[size];
        }

        public override AudioFrame CreateFrame(RtpPacketHeader header, DataBuffer payload, AudioFormat format)
        {
            // The payload takes the format's byte order before it is wrapped, so the buffer built
            // below uses the format's endianness.
            payload.LittleEndian = format.LittleEndian;
            AudioBuffer buf;
            // Packetized formats get a PacketizedAudioBuffer that also keeps the RTP header; all
            // others get a plain AudioBuffer over the payload.
            if(format.IsPacketized)
            {
                buf = new PacketizedAudioBuffer(payload, format, header);
            }
            else
            {
                buf = new AudioBuffer(payload, format);
            }
                
            return new AudioFrame(-1, buf);
        }
        #endregion
    }
}
