using System;
using VALMEBEX.IO;
using VALMEBEX.IceLink.Ice;

namespace VALMEBEX.IceLink.Srtp {
	internal class VideoTransport : Transport<VideoFrame, VideoBuffer, VideoBufferCollection, VideoFormat, VideoFormatCollection> {
		/// <summary>
		/// Creates a new instance of the SRTP.VideoTransport class.
		/// </summary>
		/// <param name="lockObject">The lock object.</param>
		/// <param name="rtpTransport">The RTP transport to use when sending packets.</param>
		/// <param name="rtcpTransport">The RTCP transport to use when sending packets.</param>
		public VideoTransport(object lockObject, VALMEBEX.IceLink.Transport rtpTransport, VALMEBEX.IceLink.Transport rtcpTransport)
			: base(lockObject, rtpTransport, rtcpTransport) {
		}

		/// <summary>
		/// Creates a frame with an SSRC and payload type.
		/// </summary>
		public override VideoFrame DoCreateFrame(VALMEBEX.IceLink.Rtp.Packet packet, VideoFormat format) {
			// Width and height are passed as -1 because the RTP packet does not carry them.
			return new VideoFrame(new VideoBuffer(-1, -1, packet.Buffer, format));
		}

	}
}
