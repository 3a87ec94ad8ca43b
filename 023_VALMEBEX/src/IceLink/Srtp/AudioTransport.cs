using System;

namespace VALMEBEX.IceLink.Srtp
{
    /// <summary>
    /// Represents an audio media transport.
    /// </summary>
    internal class AudioTransport : Transport<AudioFrame, AudioBuffer, AudioBufferCollection, AudioFormat, AudioFormatCollection>
    {
        /// <summary>
        /// Initializes a new instance of an AudioTransport.
        /// </summary>
        /// <param name="lockObject">The lock object.</param>
        /// <param name="rtpTransport">The RTP transport.</param>
        /// <param name="rtcpTransport">The RTCP transport.</param>
        public AudioTransport(object lockObject, VALMEBEX.IceLink.Transport rtpTransport, VALMEBEX.IceLink.Transport rtcpTransport)
            : base(lockObject, rtpTransport, rtcpTransport)
        {
        }

        /// <summary>
        /// Creates a new frame.
        /// </summary>
        /// <param name="packet">The intermediate packet.</param>
        /// <param name="format">The format.</param>
        /// <returns>The frame.</returns>
        public override AudioFrame DoCreateFrame(RtpPacket packet, AudioFormat format)
        {
            // The payload byte order is taken from the negotiated format before the audio buffer
            // wraps it.
            packet.Buffer.LittleEndian = format.LittleEndian;
            var buffer = new AudioBuffer(packet.Buffer, format);
            // The packet carries no duration here, so -1 is passed.
            return new AudioFrame(-1, buffer);
        }
    }
}
