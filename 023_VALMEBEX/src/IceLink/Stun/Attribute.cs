/*
 * The base for every STUN attribute: the type codes, the shared 4-byte header (a 16-bit type and a
 * 16-bit value length), and padding of the value to a 4-byte boundary. Writing goes through
 * WriteTo, which asks the subclass for its value length and value bytes. Reading goes through
 * ReadFrom, which parses the header and dispatches on the type code to the matching subclass's
 * static ReadValueFrom. Protected static helpers read and write the shared address layout of
 * family byte, port and address bytes, either plain or XORed with the message's magic cookie and
 * transaction id. Address conversions that fail fall back to an all-zero address rather than
 * throwing.
 */
using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Stun
{
    [ComVisible(true)]
    public abstract class Attribute
    {
        /// <summary>
        /// Covers the 16-bit type plus the 16-bit value length that come before every value.
        /// </summary>
        private const int HeaderSize = 4;

        /// <summary>
        /// All-zero fallbacks in byte and string form, used by the address read and write helpers
        /// when conversion fails.
        /// </summary>
        private static byte[] BlankIPv4AddressBytes;
        private static string BlankIPv4Address;
        private static byte[] BlankIPv6AddressBytes;
        private static string BlankIPv6Address;

        /// <summary>
        /// Written as the first 16 bits of the header; ReadFrom matches it against the constants
        /// below to pick a parser.
        /// </summary>
        public abstract int TypeValue { get; }

        protected abstract void WriteValueTo(DataBuffer buffer, int offset);

        protected abstract int GetValueLength();

        /// <summary>
        /// Codes of 32768 (0x8000) and above, such as this one (0x8023), are in STUN's
        /// comprehension-optional range. The smaller codes below are comprehension-required.
        /// </summary>
        public static int AlternateServerType { get { return 32803; } }

        public static int TransactionTransmitCounterType { get { return 32805; } }

        public static int ErrorCodeType { get { return 9; } }

        public static int FingerprintType { get { return 32808; } }

        public static int MappedAddressType { get { return 1; } }

        public static int MessageIntegrityType { get { return 8; } }

        public static int NonceType { get { return 21; } }

        public static int RealmType { get { return 20; } }

        public static int SoftwareType { get { return 32802; } }

        public static int UnknownAttributesType { get { return 10; } }

        public static int UsernameType { get { return 6; } }

        public static int XorMappedAddressType { get { return 32; } }

        public static int ControlledType { get { return 32809; } }

        public static int ControllingType { get { return 32810; } }

        public static int PriorityType { get { return 36; } }

        public static int UseCandidateType { get { return 37; } }

        public static int ChannelNumberType { get { return 12; } }

        public static int ConnectionIdType { get { return 42; } }

        public static int DataType { get { return 19; } }

        public static int DontFragmentType { get { return 26; } }

        public static int EvenPortType { get { return 24; } }

        public static int LifetimeType { get { return 13; } }

        public static int RequestedTransportType { get { return 25; } }

        public static int ReservationTokenType { get { return 34; } }

        public static int XorPeerAddressType { get { return 18; } }

        public static int XorRelayedAddressType { get { return 22; } }

        public static int RequestedAddressFamilyType { get { return 23; } }

        /// <summary>
        /// Fills the fallback addresses once per process, before any helper can use them.
        /// </summary>
        static Attribute()
        {
            BlankIPv4AddressBytes = new byte[4];
            BlankIPv4AddressBytes[0] = 0x00;
            BlankIPv4AddressBytes[1] = 0x00;
            BlankIPv4AddressBytes[2] = 0x00;
            BlankIPv4AddressBytes[3] = 0x00;
            BlankIPv4Address = "0.0.0.0";

            BlankIPv6AddressBytes = new byte[16];
            BlankIPv6AddressBytes[0] = 0x00;
            BlankIPv6AddressBytes[1] = 0x00;
            BlankIPv6AddressBytes[2] = 0x00;
            BlankIPv6AddressBytes[3] = 0x00;
            BlankIPv6AddressBytes[4] = 0x00;
            BlankIPv6AddressBytes[5] = 0x00;
            BlankIPv6AddressBytes[6] = 0x00;
            BlankIPv6AddressBytes[7] = 0x00;
            BlankIPv6AddressBytes[8] = 0x00;
            BlankIPv6AddressBytes[9] = 0x00;
            BlankIPv6AddressBytes[10] = 0x00;
            BlankIPv6AddressBytes[11] = 0x00;
            BlankIPv6AddressBytes[12] = 0x00;
            BlankIPv6AddressBytes[13] = 0x00;
            BlankIPv6AddressBytes[14] = 0x00;
            BlankIPv6AddressBytes[15] = 0x00;
            BlankIPv6Address = "0:0:0:0:0:0:0:0";
        }

        /// <summary>
        /// The same byte is compared against both family codes. Any other value yields None, which
        /// callers such as AlternateServerAttribute use to reject the attribute.
        /// </summary>
        protected static AddressType ReadAddressType(DataBuffer buffer, int offset)
        {
            if (buffer.Read8(offset) == AddressFamily.IPv4)
            {
                return AddressType.IPv4;
            }
            else if (buffer.Read8(offset) == AddressFamily.IPv6)
            {
                return AddressType.IPv6;
            }
            return AddressType.None;
        }

        protected static int ReadPort(DataBuffer buffer, int offset)
        {
            return buffer.Read16(offset);
        }

        /// <summary>
        /// Copies the two port bytes into a pooled buffer before XORing, so the message bytes stay
        /// unchanged. The pooled buffer is freed once the value is read.
        /// </summary>
        protected static int ReadXorPort(DataBuffer buffer, int offset, DataBuffer transactionId)
        {
            var portBuffer = DataBufferPool.Instance.Take(2);
            portBuffer.Write(buffer.Subset(offset, 2), 0);
            XorPort(portBuffer, transactionId);

            var portValue = portBuffer.Read16(0);
            portBuffer.Free();
            return portValue;
        }

        /// <summary>
        /// Reads 4 bytes for IPv4; every other type, including None, reads 16 bytes. A conversion
        /// failure returns the blank address string of that family.
        /// </summary>
        protected static string ReadIPAddress(DataBuffer buffer, int offset, AddressType addressType)
        {
            var size = (addressType == AddressType.IPv4 ? 4 : 16);
            var subset = buffer.Subset(offset, size);
            var address = string.Empty;
            try
            {
                address = TransportAddress.SanitizeIPAddress(LocalNetwork.GetAddress(subset.ToArray()));
            }
            catch (Exception)
            {
                if (addressType == AddressType.IPv4)
                {
                    address = BlankIPv4Address;
                }
                else
                {
                    address = BlankIPv6Address;
                }
            }
            return address;
        }

        /// <summary>
        /// Works like ReadIPAddress, but on a pooled copy XORed with the cookie and transaction id
        /// first, so the source buffer keeps its XORed form. The copy is freed on both the success
        /// and the fallback paths.
        /// </summary>
        protected static string ReadXorIPAddress(DataBuffer buffer, int offset, AddressType addressType, DataBuffer transactionId)
        {
            var size = (addressType == AddressType.IPv4 ? 4 : 16);
            var subsetBuffer = DataBufferPool.Instance.Take(size);
            subsetBuffer.Write(buffer.Subset(offset, size), 0);
            XorIPAddress(subsetBuffer, transactionId);
            var address = string.Empty;
            try
            {
                address = TransportAddress.SanitizeIPAddress(LocalNetwork.GetAddress(subsetBuffer.ToArray()));
            }
            catch (Exception)
            {
                if (addressType == AddressType.IPv4)
                {
                    address = BlankIPv4Address;
                }
                else
                {
                    address = BlankIPv6Address;
                }
            }
            subsetBuffer.Free();
            return address;
        }

        /// <summary>
        /// For None nothing is written, so the family byte keeps whatever the buffer already held.
        /// </summary>
        protected static void WriteAddressType(DataBuffer buffer, int offset, AddressType addressType)
        {
            if (addressType == AddressType.IPv4)
            {
                buffer.Write8(AddressFamily.IPv4, offset);
            }
            else if (addressType == AddressType.IPv6)
            {
                buffer.Write8(AddressFamily.IPv6, offset);
            }
        }

        protected static void WritePort(DataBuffer buffer, int offset, int port)
        {
            buffer.Write16(port, offset);
        }

        /// <summary>
        /// Writes the plain port first, then XORs the same two bytes through a Subset view; the
        /// reverse order would write over the XOR.
        /// </summary>
        protected static void WriteXorPort(DataBuffer buffer, int offset, int port, DataBuffer transactionId)
        {
            WritePort(buffer, offset, port);
            XorPort(buffer.Subset(offset, 2), transactionId);
        }

        /// <summary>
        /// How many bytes are written depends on the array that LocalNetwork returns, not on
        /// addressType. addressType only picks the size of the zero fallback when conversion
        /// throws.
        /// </summary>
        protected static void WriteIPAddress(DataBuffer buffer, int offset, AddressType addressType, string ipAddress)
        {
            byte[] bytes;
            try
            {
                bytes = LocalNetwork.GetAddressBytes(ipAddress);
            }
            catch (Exception)
            {
                if (addressType == AddressType.IPv4)
                {
                    bytes = BlankIPv4AddressBytes;
                }
                else
                {
                    bytes = BlankIPv6AddressBytes;
                }
            }

            buffer.WriteBytes(bytes, offset);
        }

        /// <summary>
        /// Like WriteXorPort, the plain address goes in first and is then XORed over 4 or 16 bytes,
        /// chosen by addressType.
        /// </summary>
        protected static void WriteXorIPAddress(DataBuffer buffer, int offset, AddressType addressType, string ipAddress, DataBuffer transactionId)
        {
            WriteIPAddress(buffer, offset, addressType, ipAddress);
            XorIPAddress(buffer.Subset(offset, (addressType == AddressType.IPv4 ? 4 : 16)), transactionId);
        }

        /// <summary>
        /// XORs each port byte with the cookie byte at the same index, so a 2-byte port uses the
        /// cookie's first two bytes.
        /// </summary>
        private static void XorPort(DataBuffer portBuffer, DataBuffer transactionId)
        {
            //IPv6 note: TransactionId might not be used.
            for (var i = 0; i < portBuffer.Length; i++)
            {
                portBuffer.Write8(portBuffer.Read8(i) ^ Message.MagicCookieBytes[i], i);
            }
        }

        /// <summary>
        /// A buffer no longer than the cookie gets only the cookie XOR. A longer one also has each
        /// transaction id byte XORed into the positions just after the cookie, so the transaction
        /// id must fit in the bytes that remain.
        /// </summary>
        private static void XorIPAddress(DataBuffer ipAddressBuffer, DataBuffer transactionId)
        {
            //IPv6 note: First 4 bytes of IPv6 address is MagicCookieBytes, followed by TransactionId
            for (var i = 0; i < Message.MagicCookieBytes.Length; i++)
            {
                ipAddressBuffer.Write8(ipAddressBuffer.Read8(i) ^ Message.MagicCookieBytes[i], i);
            }

            if (ipAddressBuffer.Length > Message.MagicCookieBytes.Length)
            {
                for (var i = 0; i < transactionId.Length; i++)
                {
                    ipAddressBuffer.Write8(ipAddressBuffer.Read8(i + Message.MagicCookieBytes.Length) ^ transactionId.Read8(i), i + Message.MagicCookieBytes.Length);
                }
            }
        }

        /// <summary>
        /// A linear chain that matches the code to one parser. offset points at the start of the
        /// value, and length is the declared value length without padding. Only Fingerprint and
        /// MessageIntegrity receive the whole message buffer, and only the XOR address parsers
        /// receive the transaction id. An unrecognized code returns null.
        /// </summary>
        private static Attribute CreateAttributeFromValue(int typeValue, DataBuffer buffer, int offset, int length, DataBuffer transactionId, DataBuffer messageBuffer)
        {
            if (typeValue == AlternateServerType)
            {
                return AlternateServerAttribute.ReadValueFrom(buffer, offset);
            }
            else if (typeValue == TransactionTransmitCounterType)
            {
                return TransactionTransmitCounterAttribute.ReadValueFrom(buffer, offset);
            }
            else if (typeValue == ErrorCodeType)
            {
                return ErrorCodeAttribute.ReadValueFrom(buffer, offset, length);
            }
            else if (typeValue == FingerprintType)
            {
                return FingerprintAttribute.ReadValueFrom(buffer, offset, messageBuffer);
            }
            else if (typeValue == MappedAddressType)
            {
                return MappedAddressAttribute.ReadValueFrom(buffer, offset);
            }
            else if (typeValue == MessageIntegrityType)
            {
                return MessageIntegrityAttribute.ReadValueFrom(buffer, offset, length, messageBuffer);
            }
            else if (typeValue == NonceType)
            {
                return NonceAttribute.ReadValueFrom(buffer, offset, length);
            }
            else if (typeValue == RealmType)
            {
                return RealmAttribute.ReadValueFrom(buffer, offset, length);
            }
            else if (typeValue == SoftwareType)
            {
                return SoftwareAttribute.ReadValueFrom(buffer, offset, length);
            }
            else if (typeValue == UnknownAttributesType)
            {
                return UnknownAttributesAttribute.ReadValueFrom(buffer, offset, length);
            }
            else if (typeValue == UsernameType)
            {
                return UsernameAttribute.ReadValueFrom(buffer, offset, length);
            }
            else if (typeValue == XorMappedAddressType)
            {
                return XorMappedAddressAttribute.ReadValueFrom(buffer, offset, transactionId);
            }
            else if (typeValue == ControlledType)
            {
                return Ice.ControlledAttribute.ReadValueFrom(buffer, offset);
            }
            else if (typeValue == ControllingType)
            {
                return Ice.ControllingAttribute.ReadValueFrom(buffer, offset);
            }
            else if (typeValue == PriorityType)
            {
                return Ice.PriorityAttribute.ReadValueFrom(buffer, offset);
            }
            else if (typeValue == UseCandidateType)
            {
                return Ice.UseCandidateAttribute.ReadValueFrom(buffer, offset);
            }
            else if (typeValue == ChannelNumberType)
            {
                return Turn.ChannelNumberAttribute.ReadValueFrom(buffer, offset);
            }
            else if (typeValue == ConnectionIdType)
            {
                return Turn.ConnectionIdAttribute.ReadValueFrom(buffer, offset);
            }
            else if (typeValue == DataType)
            {
                return Turn.DataAttribute.ReadValueFrom(buffer, offset, length);
            }
            else if (typeValue == DontFragmentType)
            {
                return Turn.DontFragmentAttribute.ReadValueFrom(buffer, offset);
            }
            else if (typeValue == EvenPortType)
            {
                return Turn.EvenPortAttribute.ReadValueFrom(buffer, offset);
            }
            else if (typeValue == LifetimeType)
            {
                return Turn.LifetimeAttribute.ReadValueFrom(buffer, offset);
            }
            else if (typeValue == RequestedTransportType)
            {
                return Turn.RequestedTransportAttribute.ReadValueFrom(buffer, offset);
            }
            else if (typeValue == ReservationTokenType)
            {
                return Turn.ReservationTokenAttribute.ReadValueFrom(buffer, offset);
            }
            else if (typeValue == XorPeerAddressType)
            {
                return Turn.XorPeerAddressAttribute.ReadValueFrom(buffer, offset, transactionId);
            }
            else if (typeValue == XorRelayedAddressType)
            {
                return Turn.XorRelayedAddressAttribute.ReadValueFrom(buffer, offset, transactionId);
            }
            else if (typeValue == RequestedAddressFamilyType)
            {
                return Turn.RequestedAddressFamilyAttribute.ReadValueFrom(buffer, offset);
            }
            return null;
        }

        /// <summary>
        /// Bytes needed to reach the next multiple of 4. A length of 5 gives (4 - 1) % 4 = 3, and 8
        /// gives (4 - 0) % 4 = 0; the outer % 4 turns 4 into 0.
        /// </summary>
        public int GetPaddingLength(int valueLength)
        {
            return ((4 - (valueLength % 4)) % 4);
        }

        /// <summary>
        /// Header + value + padding. For example, an IPv4 AlternateServerAttribute gives 4 + 8 + 0
        /// = 12.
        /// </summary>
        public int GetLength()
        {
            var valueLength = GetValueLength();
            return HeaderSize + GetValueLength() + GetPaddingLength(valueLength);
        }

        /// <summary>
        /// The caller must supply GetLength bytes from offset. The length field holds the unpadded
        /// value length, and the padding after the value is zero-filled.
        /// </summary>
        public void WriteTo(DataBuffer buffer, int offset)
        {
            var typeValue = TypeValue;
            var valueLength = GetValueLength();
            var paddingLength = GetPaddingLength(valueLength);

            // Each Write16 returns the advanced position through out offset, so the value begins 4
            // bytes after the original offset.
            buffer.Write16(typeValue, offset, out offset);
            buffer.Write16(valueLength, offset, out offset);

            WriteValueTo(buffer, offset);

            // Moves past the value so the padding starts right after it.
            offset += valueLength;

            if (paddingLength > 0)
            {
                buffer.Set((byte)0, offset, paddingLength);
            }
        }

        public void WriteTo(DataBuffer buffer, int offset, out int offsetPlus)
        {
            // Computed from GetLength before anything is written, so callers can place the next
            // attribute straight after this one, padding included.
            offsetPlus = offset + GetLength();
            WriteTo(buffer, offset);
        }

        /// <summary>
        /// Returns null both for an unknown type code and when the matching parser returns null, as
        /// AlternateServerAttribute does for an unknown family.
        /// </summary>
        public static Attribute ReadFrom(DataBuffer buffer, int offset, DataBuffer transactionId, DataBuffer messageBuffer)
        {
            var typeValue = buffer.Read16(offset, out offset);
            var valueLength = buffer.Read16(offset, out offset);

            var attribute = CreateAttributeFromValue(typeValue, buffer, offset, valueLength, transactionId, messageBuffer);
            if (attribute != null)
            {
                return attribute;
            }
            else
            {
                return null;
            }
        }

        public static Attribute ReadFrom(DataBuffer buffer, int offset, out int offsetPlus, DataBuffer transactionId, DataBuffer messageBuffer)
        {
            // The advance comes from the header through NextLength, not from parsing, so unknown
            // types are still stepped over. When fewer than 4 bytes remain, NextLength returns -1
            // and offsetPlus becomes offset - 1.
            offsetPlus = offset + NextLength(buffer, offset);
            return ReadFrom(buffer, offset, transactionId, messageBuffer);
        }

        /// <summary>
        /// Returns -1 when the 4-byte header does not fit in the buffer, so no length field is
        /// read.
        /// </summary>
        public static int NextLength(DataBuffer buffer, int offset)
        {
            if (offset + HeaderSize > buffer.Length)
            {
                return -1;
            }
            // The value length field follows the 2-byte type. Rounding up to a multiple of 4 adds
            // the padding: a value length of 5 gives 9, then 12.
            var length = HeaderSize + buffer.Read16(offset + 2);
            while (length % 4 != 0)
            {
                ++length; // ByteCountTo32BitBoundary
            }
            return length;
        }
    }
}
