/*
 * Holds one header extension entry, with a fixed id, type and URI and a direction that the
 * registry may change in place. It also turns an SDP extmap attribute into such an entry.
 */
namespace VALMEBEX.IceLink.Rtp
{
    internal class HeaderExtensionRegistryElement
    {
        public int Id { get; private set; }
        public HeaderExtensionType Type { get; private set; }
        public StreamDirection Direction { get; internal set; }
        public string Uri { get; private set; }

        public HeaderExtensionRegistryElement(int id, HeaderExtensionType type, StreamDirection direction, string uri)
        {
            Id = id;
            Type = type;
            Direction = direction;
            Uri = uri;
        }

        /// <summary>
        /// The URI must exactly match one of the four known strings, compared case-sensitively by
        /// the switch; a null or unknown URI gives null, so callers have to skip that attribute.
        /// The id and direction are copied from the attribute unchanged.
        /// </summary>
        internal static HeaderExtensionRegistryElement GetElementFromAttribute(Sdp.Rtp.ExtMapAttribute extMapAttribute)
        {
            var uri = extMapAttribute.Uri;
            var id = extMapAttribute.Id;
            var direction = extMapAttribute.Direction;

            if (uri != null)
            {
                switch (uri)
                {
                    case "http://www.webrtc.org/experiments/rtp-hdrext/abs-send-time":
                        return new HeaderExtensionRegistryElement(id, HeaderExtensionType.AbsSendTime, direction, uri);
                    case "urn:ietf:params:rtp-hdrext:sdes:mid":
                        return new HeaderExtensionRegistryElement(id, HeaderExtensionType.SdesMid, direction, uri);
                    case "urn:ietf:params:rtp-hdrext:sdes:rtp-stream-id":
                        return new HeaderExtensionRegistryElement(id, HeaderExtensionType.SdesRtpStreamId, direction, uri);
                    case "urn:ietf:params:rtp-hdrext:sdes:repaired-rtp-stream-id":
                        return new HeaderExtensionRegistryElement(id, HeaderExtensionType.SdesRepairedRtpStreamId, direction, uri);
                    default:
                        break;
                }
            }
            
            return null;
        }
    }
}
