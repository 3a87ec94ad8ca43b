using System;
using System.Linq;
using System.Text;

namespace VALMEBEX.IceLink.Sdp.Rtcp
{
    /// <summary>
    /// A class for parsing and encoding RTCP attributes (a=rtcp of RFC 3605).
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class Attribute : VALMEBEX.IceLink.Sdp.Attribute
    {
        /// <summary>
        /// Create an RTCP attribute.
        /// </summary>
        /// <param name="port">The port to use for RTCP messages.</param>
        /// <param name="connectionAddress">The connection address to use for RTCP messages.</param>
        public Attribute(int port, string connectionAddress)
            : this()
        {
            if (connectionAddress == null)
            {
                throw new Exception("connectionAddress cannot be null.");
            }

            // Update sets the network type to Internet and derives the address type from the
            // address text; the parser instead keeps the types as read.
            Update(port, connectionAddress);
        }

        private Attribute()
        {
            AttributeType = AttributeType.RtcpAttribute;
            // The Transport multiplexing category applies.
            MultiplexingCategory = AttributeCategory.Transport;
        }

        /// <summary>
        /// Updates an existing attribute. This method is thread-safe, but only to ensure a valid instance state. It does not guarantee that the attribute is written to the SDP.
        /// </summary>
        /// <param name="port">The port to use for RTCP messages.</param>
        /// <param name="connectionAddress">The connection address to use for RTCP messages.</param>
        public void Update(int port, string connectionAddress)
        {
            Port = port;
            NetworkType = global::VALMEBEX.IceLink.Sdp.NetworkType.Internet;
            AddressType = global::VALMEBEX.IceLink.Sdp.AddressType.GetAddressTypeForAddress(connectionAddress);
            ConnectionAddress = connectionAddress;
        }

        /// <summary>
        /// Parse from attribute value.
        /// </summary>
        /// <param name="value">The attribute value.</param>
        /// <returns></returns>
        public static new Attribute FromAttributeValue(string value)
        {
            int index = value.IndexOf(" ");
            int port = 0;
            string networkType = null;
            string addressType = null;
            string connectionAddress = null;

            // The port-only form is allowed; ConnectionAddress then stays null and
            // GetAttributeValue writes only the port.
            if (index == -1)
            {
                port = ParseAssistant.ParseIntegerValue(value);
            }
            else
            {
                port = ParseAssistant.ParseIntegerValue(value.Substring(0, index));
                value = value.Substring(index + 1);

                // After the port there must be three space-separated fields, network type, address
                // type and address; fewer make Substring throw.
                index = value.IndexOf(" ");
                networkType = value.Substring(0, index);
                value = value.Substring(index + 1);

                index = value.IndexOf(" ");
                addressType = value.Substring(0, index);
                value = value.Substring(index + 1);

                connectionAddress = value;
            }

            return new Attribute()
            {
                Port = port,
                NetworkType = networkType,
                AddressType = addressType,
                ConnectionAddress = connectionAddress
            };
        }

        /// <summary>
        /// Get attribute value.
        /// </summary>
        /// <returns></returns>
        protected override string GetAttributeValue()
        {
            StringBuilder builder = new StringBuilder();

            builder.Append(Port.ToString());
            // The network and address types are written only when an address exists, which mirrors
            // the two parse forms.
            if (ConnectionAddress != null)
            {
                builder.Append(" ");
                builder.Append(NetworkType);
                builder.Append(" ");
                builder.Append(AddressType);
                builder.Append(" ");
                builder.Append(ConnectionAddress);
            }

            return builder.ToString();
        }

        /// <summary>
        /// The port to use for RTCP messages.
        /// </summary>
        public int Port
        {
            get;
            private set;
        }

        /// <summary>
        /// The network type to use for RTCP messages.
        /// </summary>
        public string NetworkType
        {
            get;
            private set;
        }

        /// <summary>
        /// The address type to use for RTCP messages.
        /// </summary>
        public string AddressType
        {
            get;
            private set;
        }

        /// <summary>
        /// The connection address to use for RTCP messages.
        /// </summary>
        public string ConnectionAddress
        {
            get;
            private set;
        }
    }
}
