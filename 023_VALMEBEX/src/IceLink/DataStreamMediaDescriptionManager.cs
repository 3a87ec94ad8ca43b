/*
 * Builds and reads the SDP media section for a data stream carried over SCTP on DTLS. When
 * creating a description, it takes the base media description, marks it as an application section
 * using the DTLS/SCTP transport, and adds SCTP port, send-receive direction and maximum message
 * size attributes. When processing a description, it checks that the direction is send-receive and
 * that DTLS is in use. It then stores the negotiated SCTP port and maximum message size in its
 * properties.
 */
using System;
using VALMEBEX.IceLink.Sdp;
using VALMEBEX.IceLink.Sdp.Sctp;
using VALMEBEX.IceLink.Sctp;

namespace VALMEBEX.IceLink
{
    internal class DataStreamMediaDescriptionManager : MediaDescriptionManager
    {
        /// <summary>
        /// Holds the SCTP port from the last processed description; when that description names no
        /// port, the previous value is kept.
        /// </summary>
        public int SctpPort { get; set; }
        /// <summary>
        /// -1 means not given, for a transport protocol other than the DTLS/SCTP ones; otherwise it
        /// is the peer's value, 64000 by default, or Sctp.Transport.Unset when the peer sent 0.
        /// </summary>
        public long MaxMessageSize { get; private set; }
      
        public override VALMEBEX.IceLink.Sdp.MediaDescription CreateSdpMediaDescription(MediaDescriptionRequirements requirements, VALMEBEX.IceLink.Sdp.Message sdpMessage, bool isOffer, bool renegotiation)
        {
            MediaDescription mediaDescription = base.CreateSdpMediaDescription(requirements, sdpMessage, isOffer, renegotiation);

            // Throws rather than returning an Error, so a caller creating a data-stream offer or
            // answer must have set DTLS parameters first.
            if (requirements.DtlsParameters == null)
            {
                throw new Exception("Dtls is mandatory for Data Streams, but local Dtls parameters were not set prior to signalling exchnage.");
            }

            // The requirements must be DataStreamMediaDescriptionRequirements; any other type
            // makes this cast throw.
            DataStreamMediaDescriptionRequirements dataRequirements = (DataStreamMediaDescriptionRequirements)requirements;

            VALMEBEX.IceLink.Sdp.Media media = mediaDescription.Media;

            // Post-process SDP for additional localization.
            media.TransportProtocol = Sdp.Sctp.Media.UdpDtlsSctpTransportProtocol;
            media.FormatDescription = Sdp.Sctp.Media.WebRtcDatachannelAssociationUsage;
            media.MediaType = VALMEBEX.IceLink.Sdp.MediaType.Application;

            int sctpPort = dataRequirements.SctpPort;
            mediaDescription.AddMediaAttribute(new PortAttribute(sctpPort));

            // Always advertises send-receive, the only direction ProcessSdpMediaDescription
            // accepts.
            DirectionAttribute direction = DirectionAttribute.GenerateDirectionAttribute(StreamDirection.SendReceive);
            mediaDescription.AddMediaAttribute(direction);

            MaxMessageSizeAttribute maxMessageSize = new MaxMessageSizeAttribute(dataRequirements.MaxMessageSize);
            mediaDescription.AddMediaAttribute(maxMessageSize);
            
            return mediaDescription;
        }

        public override Error ProcessSdpMediaDescription(MediaDescriptionRequirementsBase mediaRequirements, VALMEBEX.IceLink.Sdp.Message sdpMessage, int index, bool isLocalDescription, bool isRenegotiation, bool isOffer)
        {
            Error error = base.ProcessSdpMediaDescription(mediaRequirements, sdpMessage, index, isLocalDescription, isRenegotiation, isOffer);
            if (error != null)
            {
                return error;
            }

            MediaDescription mediaDescription = sdpMessage.MediaDescriptions[index];

            // The direction comes from the media section, then the session level, and otherwise
            // defaults to SendReceive.
            StreamDirection direction = mediaDescription.StreamDirection;
            if (direction == StreamDirection.Unset)
            {
                direction = sdpMessage.GetSessionLevelDirection();
            }
            if (direction == StreamDirection.Unset)
            {
                direction = StreamDirection.SendReceive;
            }
            if (direction != StreamDirection.SendReceive)
            {
                return new Error(ErrorCode.StreamDirectionMismatch, new Exception(string.Format("Data streams only support SendReceive direction; however, remote peer supplied {0} direction.", direction.ToString())));
            }

            // UseDtls comes from the base class and reflects what the base processing decided for
            // this description.
            if (!UseDtls)
            {
                return new Error(ErrorCode.StreamEncryptionMismatch, new Exception("Data streams must use Dtls encryption; however, the remote peer does not support it."));
            }

            int sctpPort = SctpPort;
            // -1 marks that no max-message-size attribute was present.
            long maxMessageSize = -1;
            PortAttribute portAttribute = mediaDescription.SctpPortAttribute;
            MapAttribute mapAttribute = mediaDescription.SctpMapAttribute;
            // An sctp-port attribute takes precedence over the older sctpmap form; with neither,
            // the current SctpPort is kept.
            if (portAttribute != null)
            {
                sctpPort = portAttribute.Port;
            }
            else if (mapAttribute != null)
            {
                sctpPort = mapAttribute.Port;
            }

            SctpPort = sctpPort;

            MaxMessageSizeAttribute maxMessageSizeAttribute = mediaDescription.SctpMaxMessageSizeAttribute;
            if (maxMessageSizeAttribute != null)
            {
                maxMessageSize = maxMessageSizeAttribute.MaxMessageSize;
            }

            if (mediaDescription.Media.TransportProtocol == Sdp.Sctp.Media.UdpDtlsSctpTransportProtocol || mediaDescription.Media.TransportProtocol == Sdp.Sctp.Media.TcpDtlsSctpTransportProtocol)
            {
                // A missing attribute on a DTLS/SCTP section defaults to 64000 bytes.
                if (maxMessageSize == -1)
                {
                    maxMessageSize = 64000; // default if missing
                }
                else if (maxMessageSize == 0)
                {
                    // A value of 0 from the peer is stored as Sctp.Transport.Unset instead of a
                    // zero limit.
                    maxMessageSize = Sctp.Transport.Unset;
                }
            }
            MaxMessageSize = maxMessageSize;

            // error is null here, since any earlier error returned above.
            return error;
        }
    }
}
