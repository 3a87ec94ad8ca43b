using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace VALMEBEX.IceLink.Sdp.Ice
{
    /// <summary>
    /// A class for parsing an encoding ICE candidate attributes (a=candidate of draft-ietf-mmusic-ice).
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class CandidateAttribute : Attribute
    {
        /// <summary>
        /// The default is an empty string rather than null, and the setter rejects null, so
        /// Foundation is never null.
        /// </summary>
        private string _Foundation = string.Empty;
        /// <summary>
        /// The ICE Foundation.
        /// </summary>
        public string Foundation
        {
            get
            {
                return _Foundation;
            }
            set
            {
                if (value == null)
                {
                    throw new Exception("Foundation cannot be null.");
                }
                _Foundation = value;
            }
        }

        /// <summary>
        /// The ICE component ID.
        /// </summary>
        public int ComponentId
        {
            get;
            set;
        }

        /// <summary>
        /// The ICE transport protocol.
        /// </summary>
        public string Protocol
        {
            get;
            set;
        }

        /// <summary>
        /// The ICE priority value.
        /// </summary>
        public long Priority
        {
            get;
            set;
        }

        /// <summary>
        /// ConnectionAddress and CandidateType have no default and are null until they are set,
        /// even though their setters reject null.
        /// </summary>
        private string _ConnectionAddress;
        /// <summary>
        /// The ICE candidate connection address.
        /// </summary>
        public string ConnectionAddress
        {
            get
            {
                return _ConnectionAddress;
            }
            set
            {
                if (value == null)
                {
                    throw new Exception("Connection address cannot be null.");
                }
                _ConnectionAddress = value;
            }
        }

        /// <summary>
        /// The ICE candidate port.
        /// </summary>
        public int Port
        {
            get;
            set;
        }

        private string _CandidateType;
        /// <summary>
        /// The ICE candidate type.
        /// </summary>
        public string CandidateType
        {
            get
            {
                return _CandidateType;
            }
            set
            {
                if (value == null)
                {
                    throw new Exception("Candidate type cannot be null.");
                }
                _CandidateType = value;
            }
        }

        /// <summary>
        /// The ICE base connection address.
        /// </summary>
        public string RelatedAddress
        {
            get;
            set;
        }

        /// <summary>
        /// The ICE base port.
        /// </summary>
        public int RelatedPort
        {
            get;
            set;
        }

        /// <summary>
        /// The ICE candidate extensions.
        /// </summary>
        public Dictionary<string, string> Extensions
        {
            get;
            private set;
        }

        /// <summary>
        /// Create an ICE candidate attribute.
        /// </summary>
        /// <param name="foundation">The ICE foundation.</param>
        /// <param name="priority">The ICE priority.</param>
        /// <param name="connectionAddress">The ICE connection address</param>
        /// <param name="port">The ICE port.</param>
        /// <param name="candidateType">The ICE candidate type.</param>
        /// <param name="componentId">The ICE component ID.</param>
        public CandidateAttribute(string foundation, long priority, string connectionAddress, int port, string candidateType, int componentId)
            : this(foundation, priority, connectionAddress, port, candidateType, null, 0, "udp", componentId)
        {

        }

        /// <summary>
        /// Create an ICE candidate attribute.
        /// </summary>
        /// <param name="foundation">The ICE foundation.</param>
        /// <param name="priority">The ICE priority.</param>
        /// <param name="connectionAddress">The ICE connection address</param>
        /// <param name="port">The ICE port.</param>
        /// <param name="candidateType">The ICE candidate type.</param>
        /// <param name="relatedAddress">The ICE base connection address.</param>
        /// <param name="relatedPort">The ICE base port.</param>
        /// <param name="protocol">The ICE transport protocol.</param>
        /// <param name="componentId">The ICE component ID.</param>
        public CandidateAttribute(string foundation, long priority, string connectionAddress, int port, string candidateType, string relatedAddress, int relatedPort, string protocol, int componentId)
            : this()
        {
            // Foundation, ConnectionAddress and CandidateType are assigned through setters that
            // throw on null.
            Foundation = foundation;
            Protocol = protocol;
            Priority = priority;
            ConnectionAddress = connectionAddress;
            Port = port;
            CandidateType = candidateType;
            RelatedAddress = relatedAddress;
            RelatedPort = relatedPort;
            ComponentId = componentId;
            // Only these constructors create the dictionary; the private constructor leaves it
            // null until FromAttributeValue assigns it.
            Extensions = new Dictionary<string, string>();
        }

        private CandidateAttribute()
        {
            AttributeType = AttributeType.IceCandidateAttribute;
            MultiplexingCategory = AttributeCategory.Transport;
        }

        /// <summary>
        /// Parse from attribute value.
        /// </summary>
        /// <param name="value">The attribute value.</param>
        /// <returns></returns>
        public static new CandidateAttribute FromAttributeValue(string value)
        {
            int index = value.IndexOf(" ");
            string foundation = value.Substring(0, index);
            value = value.Substring(index + 1);
            index = value.IndexOf(" ");
            int componentId = ParseAssistant.ParseIntegerValue(value.Substring(0, index));
            value = value.Substring(index + 1);
            index = value.IndexOf(" ");
            // The protocol is lowercased so that "UDP" and "udp" compare equal.
            string protocol = value.Substring(0, index).ToLower();
            value = value.Substring(index + 1);
            index = value.IndexOf(" ");
            // long is used for priority because values up to the unsigned 32-bit maximum exceed
            // int.
            long priority = ParseAssistant.ParseLongValue(value.Substring(0, index));
            value = value.Substring(index + 1);
            index = value.IndexOf(" ");
            string connectionAddress = value.Substring(0, index);
            value = value.Substring(index + 1);
            index = value.IndexOf(" ");
            int port = ParseAssistant.ParseIntegerValue(value.Substring(0, index));
            // After the port, the text must still contain a space; a line ending at the port makes
            // Substring throw.
            value = value.Substring(index + 1);

            Dictionary<string, string> extensionPairs = new Dictionary<string, string>();
            string[] extensionTokens = value.Split(' ');
            int extensionCount = extensionTokens.Length;
            string candidateType = null;
            string relatedAddress = null;
            int relatedPort = 0;
            // A trailing unpaired token is dropped, so "typ host generation" keeps only typ.
            if ((extensionCount % 2) == 1)
            {
                extensionCount--;
            }
            for (int i = 0; i < extensionCount; i += 2)
            {
                string extensionKey = extensionTokens[i];
                string extensionValue = extensionTokens[i + 1];

                if (extensionKey == "typ")
                {
                    candidateType = extensionValue;
                }
                else if (extensionKey == "raddr")
                {
                    relatedAddress = extensionValue;
                }
                else if (extensionKey == "rport")
                {
                    relatedPort = ParseAssistant.ParseIntegerValue(extensionValue);
                }
                else
                {
                    // Duplicate unknown keys keep the last value.
                    extensionPairs[extensionKey] = extensionValue;
                }
            }
            // With no "typ" token, candidateType stays null, and the CandidateType setter throws
            // here.
            return new CandidateAttribute()
            {
                Foundation = foundation,
                ComponentId = componentId,
                Protocol = protocol,
                Priority = priority,
                ConnectionAddress = connectionAddress,
                Port = port,
                Extensions = extensionPairs,
                CandidateType = candidateType,
                RelatedAddress = relatedAddress,
                RelatedPort = relatedPort
            };
        }

        /// <summary>
        /// Get attribute value.
        /// </summary>
        /// <returns></returns>
        protected override string GetAttributeValue()
        {
            StringBuilder builder = new StringBuilder();

            // typically: foundation, compID, protocol, priority, connectionAddress, port, name1, value1, name2, value2...
            builder.Append(Foundation);
            builder.Append(" ");
            builder.Append(ComponentId.ToString());
            builder.Append(" ");
            builder.Append(Protocol);
            builder.Append(" ");
            builder.Append(Priority.ToString());
            builder.Append(" ");
            builder.Append(ConnectionAddress);
            builder.Append(" ");
            builder.Append(Port.ToString());
            builder.Append(" ");
            builder.Append("typ");
            builder.Append(" ");
            builder.Append(CandidateType);

            // Host candidates never get raddr or rport, even if RelatedAddress is set.
            if (CandidateType != global::VALMEBEX.IceLink.Sdp.Ice.CandidateType.Host)
            {
                if (RelatedAddress != null)
                {
                    builder.Append(" ");
                    builder.Append("raddr");
                    builder.Append(" ");
                    builder.Append(RelatedAddress);
                    builder.Append(" ");
                    builder.Append("rport");
                    builder.Append(" ");
                    builder.Append(RelatedPort.ToString());
                }
            }

            // Extensions follow the related address fields, in the dictionary's enumeration order.
            foreach (string extensionKey in Extensions.Keys)
            {
                builder.Append(" ");
                builder.Append(extensionKey);
                builder.Append(" ");
                builder.Append(Extensions[extensionKey]);
            }

            return builder.ToString();
        }
    }
}
