using VALMEBEX;
using VALMEBEX.IceLink.Sdp.Rtp;
using System;
using System.Linq;
using System.Text;

namespace VALMEBEX.IceLink.Sdp {
    /// <summary>
    /// <see href="http://tools.ietf.org/html/rfc4566#section-5.14">RFC 4566: Media Descriptions (optional part)</see>
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class Media {
        /// <summary>
        /// Gets or sets the type of the media.
        /// </summary>
        /// <value>The type of the media.</value>
        public string MediaType {
            get;
            set;
        }

        /// <summary>
        /// Gets or sets the transport port.
        /// </summary>
        /// <value>The transport port.</value>
        public int TransportPort {
            get;
            set;
        }

        /// <summary>
        /// Gets or sets the transport protocol.
        /// </summary>
        /// <value>The transport protocol.</value>
        public string TransportProtocol {
            get;
            set;
        }

        /// <summary>
        /// Gets or sets the number of ports.
        /// </summary>
        /// <value>The number of ports.</value>
        public short NumberOfPorts {
            get;
            set;
        }

        /// <summary>
        /// Gets or sets the format description.
        /// </summary>
        /// <value>The format description.</value>
        public string FormatDescription {
            get;
            set;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="Media"/> class.
        /// </summary>
        public Media() {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="Media"/> class.
        /// </summary>
        /// <param name="mediaType">Type of the media.</param>
        /// <param name="transportPort">The transport port.</param>
        /// <param name="transportProtocol">The transport protocol.</param>
        public Media(string mediaType, int transportPort, string transportProtocol)
            : this(mediaType, transportPort, transportProtocol, null) {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="Media"/> class.
        /// </summary>
        /// <param name="mediaType">Type of the media.</param>
        /// <param name="transportPort">The transport port.</param>
        /// <param name="transportProtocol">The transport protocol.</param>
        /// <param name="formatDescription">The format description.</param>
        public Media(string mediaType, int transportPort, string transportProtocol, string formatDescription) {
            if (mediaType == null) {
                throw new Exception("mediaType cannot be null.");
            }
            if (transportProtocol == null) {
                throw new Exception("transportProtocol cannot be null.");
            }
            MediaType = mediaType;
            TransportPort = transportPort;
            // Defaults to 1; Parse replaces it when the port field has the "port/count" form.
            NumberOfPorts = DefaultNumberOfPorts;
            TransportProtocol = transportProtocol;
            FormatDescription = formatDescription;
        }

        /// <summary>
        /// Returns a <see cref="System.String"/> that represents this instance.
        /// </summary>
        public override string ToString() {
            var buffer = new StringBuilder();
            buffer.Append("m=");
            buffer.Append(MediaType);
            buffer.Append(" ");
            buffer.Append(TransportPort.ToString());
            // A count of 1 or less is omitted, giving "m=audio 9 RTP/AVP 0" instead of "9/1".
            if (NumberOfPorts > 1) {
                buffer.Append("/");
                buffer.Append(NumberOfPorts.ToString());
            }
            buffer.Append(" ");
            buffer.Append(TransportProtocol);
            // A null format description writes nothing after the protocol. An empty string still
            // adds a trailing space.
            if (FormatDescription != null) {
                buffer.Append(" ");
                buffer.Append(FormatDescription);
            }
            return buffer.ToString();
        }

        /// <summary>
        /// Parses the specified string as a SDP media.
        /// </summary>
        /// <param name="s">The string.</param>
        public static Media Parse(string s) {
            // Drops the two-character "m=" prefix. The line needs at least type, port and
            // protocol, e.g. "m=audio 9/2 RTP/AVP 0 8".
            s = s.Substring(2);
            var mediaParts = s.Split(' ');
            var mediaType = mediaParts[0];
            var portParts = mediaParts[1].Split('/');
            var transportPort = ParseAssistant.ParseIntegerValue(portParts[0]);
            var transportProtocol = mediaParts[2];
            // Joins every token after the protocol, giving an empty string when there are none.
            var formatDescription = string.Join(" ", StringAssistant.SubArray(mediaParts, 3));
            Media media;
            // The protocol string chooses the subtype, and unknown protocols fall back to plain
            // Media.
            if (transportProtocol == UdpMedia.UdpTransportProtocol) {
                media = new UdpMedia(mediaType, transportPort, formatDescription);
            }
            else if (transportProtocol == Rtp.Media.RtpAvpTransportProtocol ||
                     transportProtocol == Rtp.Media.RtpSavpTransportProtocol ||
                     transportProtocol == Rtp.Media.RtpAvpfTransportProtocol ||
                     transportProtocol == Rtp.Media.RtpSavpfTransportProtocol ||
                     transportProtocol == Rtp.Media.UdpTlsRtpSavpTransportProtocol ||
                     transportProtocol == Rtp.Media.UdpTlsRtpSavpfTransportProtocol) {
                var formats = new Int32[0];
                // For RTP protocols every format token must be an integer payload type, or parsing
                // fails.
                if (!String.IsNullOrEmpty(formatDescription)) {
                    var formatStrings = formatDescription.Split(' ');
                    formats = new Int32[formatStrings.Length];
                    for (int ii = 0; ii < formats.Length; ii++)
                    {
                        formats[ii] = ParseAssistant.ParseIntegerValue(formatStrings[ii]);
                    }
                }
                media = new Rtp.Media(mediaType, transportPort, transportProtocol, formats);
            }
            else if (transportProtocol == VALMEBEX.IceLink.Sdp.Sctp.Media.DtlsSctpTransportProtocol ||
                     transportProtocol == VALMEBEX.IceLink.Sdp.Sctp.Media.SctpDtlsTransportProtocol ||
                     transportProtocol == VALMEBEX.IceLink.Sdp.Sctp.Media.SctpTransportProtocol ||
                     transportProtocol == VALMEBEX.IceLink.Sdp.Sctp.Media.TcpDtlsSctpTransportProtocol ||
                     transportProtocol == VALMEBEX.IceLink.Sdp.Sctp.Media.UdpDtlsSctpTransportProtocol) {
                media = new VALMEBEX.IceLink.Sdp.Sctp.Media(mediaType, transportPort, transportProtocol, formatDescription);
            }
            else {
                media = new Media(mediaType, transportPort, transportProtocol, formatDescription);
            }
            // Set after construction so the parsed count replaces the default of 1 on whichever
            // subtype was built.
            if (portParts.Length == 2) {
                media.NumberOfPorts = ParseAssistant.ParseShortValue(portParts[1]);
            }
            return media;
        }

        private static short DefaultNumberOfPorts = 1;
    }
}
