/*
 * A STUN attribute holding an alternate server's address and port. It is read and written in the
 * layout that Attribute's helpers share: a zero byte, a family byte, a 16-bit port, then the raw
 * address bytes.
 */
using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Stun
{
    [ComVisible(true)]
    public class AlternateServerAttribute : Attribute
    {
        public string IPAddress { get; set; }

        public int Port { get; set; }

        public override int TypeValue { get { return Attribute.AlternateServerType; } }

        /// <summary>
        /// Lets ReadValueFrom set the properties directly, because ReadIPAddress has already
        /// sanitized the address.
        /// </summary>
        private AlternateServerAttribute()
        {
        }

        public AlternateServerAttribute(string ipAddress, int port)
        {
            IPAddress = TransportAddress.SanitizeIPAddress(ipAddress);
            Port = port;
        }

        public static AlternateServerAttribute ReadValueFrom(DataBuffer buffer, int offset)
        {
            // Offset + 0 is the reserved byte, so the family byte is read at offset + 1. A family
            // that is neither IPv4 nor IPv6 makes the whole attribute null.
            var addressType = ReadAddressType(buffer, offset + 1);
            if (addressType == AddressType.None)
            {
                return null;
            }

            var port = ReadPort(buffer, offset + 2);
            var ipAddress = ReadIPAddress(buffer, offset + 4, addressType);

            return new AlternateServerAttribute()
            {
                Port = port,
                IPAddress = ipAddress
            };
        }

        protected override int GetValueLength()
        {
            // 8 is 1 reserved byte + 1 family byte + 2 port bytes + 4 address bytes. Any type
            // other than IPv4 is sized as IPv6, giving 4 + 16 = 20.
            return LocalNetwork.GetAddressType(IPAddress) == AddressType.IPv4 ? 8 : 20;
        }

        protected override void WriteValueTo(DataBuffer buffer, int offset)
        {
            var addressType = LocalNetwork.GetAddressType(IPAddress);

            buffer.Write8((byte)(0x00), offset);
            WriteAddressType(buffer, offset + 1, addressType);
            WritePort(buffer, offset + 2, Port);
            WriteIPAddress(buffer, offset + 4, addressType, IPAddress);
        }

        public override string ToString()
        {
            return string.Format("ALTERNATE-SERVER {0}:{1}", IPAddress, Port.ToString());
        }
    }
}
