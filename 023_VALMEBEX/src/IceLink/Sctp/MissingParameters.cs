/*
 * Encodes and decodes the type-length-value parameters carried in SCTP chunks such as INIT and
 * INIT ACK. Each parameter class writes through GenericChunkParameter.Write and reads its value
 * through GenericChunkParameter.Read. Read expects the parameter at index 0, returns null with
 * offsetPlus 0 when the length field cannot be used, and otherwise reports the padded length as
 * the step to the next parameter. Each ParseBytes passes that null on, or wraps the value in its
 * own type. GenericChunkParameter also holds parameters of any other type as raw bytes, and
 * UnrecognizedParameterChunkParameter nests whole encoded parameters inside its value.
 */
using System;
using System.Collections.Generic;
using System.Text;

namespace VALMEBEX.IceLink.Sctp
{
    /// <summary>
    /// INIT and INIT ACK parameter types (RFC 4960 section 3.3.2, RFC 3758, RFC 4895, RFC 4820, RFC 5061).
    /// </summary>
    internal class ChunkParameterType
    {
        /// <summary>
        /// In RFC 4960 the top two bits of a parameter type tell a receiver what to do with an
        /// unknown one. 0x8002 to 0x8008 have 0x8000 set, meaning skip it and go on; 0xC000 also
        /// has 0x4000 set, meaning report it as well.
        /// </summary>
        public const int IPv4 = 5;
        public const int CookiePreservative = 9;
        public const int HostNameAddress = 11;
        public const int SupportedAddressTypes = 12;
        public const int Random = 0x8002;
        public const int ChunkList = 0x8003;
        public const int RequestedHmacIdentifiers = 0x8004;
        public const int SupportedExtensions = 0x8008;
        public const int ForwardTsnSupported = 0xC000;
    }

    /// <summary>
    /// Parameter types as the TLV parser names them.
    /// </summary>
    internal class TlvParameterType
    {
        /// <summary>
        /// These are the values the TlvParameter subclasses here stamp into Type in their
        /// constructors. HeartbeatInfo, Cookie, UnrecognizedParameter and Pad appear only in this
        /// table.
        /// </summary>
        public const int HeartbeatInfo = 1;
        public const int Ipv4 = 5;
        public const int Cookie = 7;
        public const int UnrecognizedParameter = 8;
        public const int CookiePreservative = 9;
        public const int HostName = 11;
        public const int AddrTypes = 12;
        public const int Random = 0x8002;
        public const int ChunkList = 0x8003;
        public const int RequestedHmacAlgorithm = 0x8004;
        public const int Pad = 0x8005;
        public const int SupportedExtensions = 0x8008;
        public const int ForwardTsnSupported = 0xC000;
    }

    /// <summary>
    /// A parameter kept as its type and value bytes; also used for any type this side does not know.
    /// </summary>
    internal class GenericChunkParameter : TlvParameter
    {
        /// <summary>
        /// The value without its 4-byte header or padding.
        /// </summary>
        public byte[] Value { get; private set; }

        public GenericChunkParameter(int type, byte[] value)
        {
            Type = type;
            Value = value;
        }

        public override byte[] GetBytes()
        {
            return Write(Type, Value);
        }

        /// <summary>
        /// Parses any parameter at index 0 as raw type and value; it returns null when Read fails.
        /// </summary>
        public static GenericChunkParameter ParseBytes(byte[] bytes, out int offsetPlus)
        {
            byte[] value = Read(bytes, out offsetPlus);
            // The type comes from the first two bytes and is not checked, so a parameter of any
            // type parses this way.
            return value == null ? null : new GenericChunkParameter(Binary.FromBytes16(bytes, 0, false), value);
        }

        /// <summary>
        /// Gives any parameter a uniform type-and-value form. A generic one is returned as is;
        /// others are encoded and parsed back, which yields null if that parse fails.
        /// </summary>
        public static GenericChunkParameter ToGenericParameter(TlvParameter parameter)
        {
            var generic = parameter as GenericChunkParameter;
            if (generic != null)
            {
                return generic;
            }
            int offsetPlus;
            return ParseBytes(parameter.GetBytes(), out offsetPlus);
        }

        /// <summary>
        /// Type, length (header included), value, then zero padding to a multiple of 4.
        /// </summary>
        internal static byte[] Write(int type, byte[] value)
        {
            var bytes = new ByteCollection();
            bytes.AddRange(Binary.ToBytes16(type, false));
            bytes.AddRange(Binary.ToBytes16(4 + value.Length, false));
            bytes.AddRange(value);
            while (bytes.Count % 4 != 0)
            {
                bytes.Add(0);
            }
            return bytes.ToArray();
        }

        /// <summary>
        /// Reads the value of the parameter at index 0; offsetPlus counts the padding too.
        /// </summary>
        internal static byte[] Read(byte[] bytes, out int offsetPlus)
        {
            try
            {
                // The length field includes the 4-byte header but not the padding.
                int length = Binary.FromBytes16(bytes, 2, false);
                // A length below 4 makes the size negative, which throws and is caught below as
                // null with offsetPlus 0.
                var value = new byte[length - 4];
                BitAssistant.Copy(bytes, 4, value, 0, value.Length);
                // Step to the next parameter: length 9 gives 12, and length 8 stays 8.
                offsetPlus = length + (4 - length % 4) % 4;
                return value;
            }
            catch (Exception)
            {
                offsetPlus = 0;
                return null;
            }
        }
    }

    /// <summary>
    /// Heartbeat Info (1): opaque bytes, written and read back unchanged.
    /// </summary>
    internal class HeartbeatInfoChunkParameter : TlvParameter
    {
        public byte[] HeartbeatInformation { get; private set; }

        public HeartbeatInfoChunkParameter(byte[] heartbeatInformation)
        {
            Type = TlvParameterType.HeartbeatInfo;
            HeartbeatInformation = heartbeatInformation;
        }

        public override byte[] GetBytes()
        {
            return GenericChunkParameter.Write(Type, HeartbeatInformation);
        }

        public static HeartbeatInfoChunkParameter ParseBytes(byte[] bytes, out int offsetPlus)
        {
            byte[] value = GenericChunkParameter.Read(bytes, out offsetPlus);
            return value == null ? null : new HeartbeatInfoChunkParameter(value);
        }
    }

    /// <summary>
    /// IPv4 Address (5): the address bytes as given. Neither direction checks that there are four.
    /// </summary>
    internal class IPv4ChunkParameter : TlvParameter
    {
        public byte[] Address { get; private set; }

        public IPv4ChunkParameter(byte[] address)
        {
            Type = TlvParameterType.Ipv4;
            Address = address;
        }

        public override byte[] GetBytes()
        {
            return GenericChunkParameter.Write(Type, Address);
        }

        public static IPv4ChunkParameter ParseBytes(byte[] bytes, out int offsetPlus)
        {
            byte[] value = GenericChunkParameter.Read(bytes, out offsetPlus);
            return value == null ? null : new IPv4ChunkParameter(value);
        }
    }

    /// <summary>
    /// State Cookie (7): the cookie of the INIT ACK, opaque to the receiver.
    /// </summary>
    internal class StateCookieChunkParameter : TlvParameter
    {
        public byte[] StateCookieBytes { get; private set; }

        /// <summary>
        /// The cookie this side made; null for a parsed parameter.
        /// </summary>
        public StateCookie StateCookie { get; private set; }

        /// <summary>
        /// The byte constructor runs first, setting Type and the encoded bytes; the cookie object
        /// is stored after that.
        /// </summary>
        public StateCookieChunkParameter(StateCookie cookie)
            : this(cookie.GetBytes())
        {
            StateCookie = cookie;
        }

        public StateCookieChunkParameter(byte[] stateCookieBytes)
        {
            Type = TlvParameterType.Cookie;
            StateCookieBytes = stateCookieBytes;
        }

        public override byte[] GetBytes()
        {
            return GenericChunkParameter.Write(Type, StateCookieBytes);
        }

        public static StateCookieChunkParameter ParseBytes(byte[] bytes, out int offsetPlus)
        {
            byte[] value = GenericChunkParameter.Read(bytes, out offsetPlus);
            return value == null ? null : new StateCookieChunkParameter(value);
        }
    }

    /// <summary>
    /// Unrecognized Parameter (8): the INIT parameters this side did not know, sent back in the INIT ACK.
    /// </summary>
    internal class UnrecognizedParameterChunkParameter : TlvParameter
    {
        public TlvParameter[] UnrecognizedParameters { get; private set; }

        public UnrecognizedParameterChunkParameter(TlvParameter[] unrecognizedParameters)
        {
            Type = TlvParameterType.UnrecognizedParameter;
            UnrecognizedParameters = unrecognizedParameters;
        }

        /// <summary>
        /// The value is the full encoding of each nested parameter, header and padding included,
        /// one after another.
        /// </summary>
        public override byte[] GetBytes()
        {
            var value = new ByteCollection();
            foreach (var parameter in UnrecognizedParameters)
            {
                value.AddRange(parameter.GetBytes());
            }
            return GenericChunkParameter.Write(Type, value.ToArray());
        }

        /// <summary>
        /// Null when the outer value cannot be read.
        /// </summary>
        public static UnrecognizedParameterChunkParameter ParseBytes(byte[] bytes, out int offsetPlus)
        {
            byte[] value = GenericChunkParameter.Read(bytes, out offsetPlus);
            if (value == null)
            {
                return null;
            }
            var parameters = new List<TlvParameter>();
            int offset = 0;
            // Walks the nested parameters with TlvParameter.ParseBytes and stops at the first null
            // or zero step, so a bad entry ends the loop instead of spinning. Entries read before
            // it are kept.
            while (offset < value.Length)
            {
                int parameterLength;
                TlvParameter parameter = TlvParameter.ParseBytes(value, offset, out parameterLength);
                if (parameter == null || parameterLength == 0)
                {
                    break;
                }
                parameters.Add(parameter);
                offset += parameterLength;
            }
            return new UnrecognizedParameterChunkParameter(parameters.ToArray());
        }
    }

    /// <summary>
    /// Cookie Preservative (9): the suggested cookie life-span increment in milliseconds.
    /// </summary>
    internal class CookiePreservativeChunkParameter : TlvParameter
    {
        /// <summary>
        /// Held as long so the unsigned 32-bit value stays positive.
        /// </summary>
        public long SuggestedCookieLifeSpanIncrement { get; private set; }

        public CookiePreservativeChunkParameter(long suggestedCookieLifeSpanIncrement)
        {
            Type = TlvParameterType.CookiePreservative;
            SuggestedCookieLifeSpanIncrement = suggestedCookieLifeSpanIncrement;
        }

        public override byte[] GetBytes()
        {
            // A 4-byte value, so the parameter is 8 bytes and needs no padding.
            return GenericChunkParameter.Write(Type, Binary.ToBytes32(SuggestedCookieLifeSpanIncrement, false));
        }

        public static CookiePreservativeChunkParameter ParseBytes(byte[] bytes, out int offsetPlus)
        {
            byte[] value = GenericChunkParameter.Read(bytes, out offsetPlus);
            // Takes the first 4 bytes of the value as the increment.
            return value == null ? null : new CookiePreservativeChunkParameter(Binary.FromBytes32(value, 0, false));
        }
    }

    /// <summary>
    /// Host Name Address (11): a host name ending in a NUL byte.
    /// </summary>
    internal class HostNameAddressChunkParameter : TlvParameter
    {
        public string HostName { get; private set; }

        public HostNameAddressChunkParameter(string hostName)
        {
            Type = TlvParameterType.HostName;
            HostName = hostName;
        }

        public override byte[] GetBytes()
        {
            var value = new ByteCollection();
            // ASCII bytes plus one NUL terminator, so a 4-character name gives a 5-byte value and
            // length 9, padded to 12.
            value.AddRange(Encoding.ASCII.GetBytes(HostName));
            value.Add(0);
            return GenericChunkParameter.Write(Type, value.ToArray());
        }

        public static HostNameAddressChunkParameter ParseBytes(byte[] bytes, out int offsetPlus)
        {
            byte[] value = GenericChunkParameter.Read(bytes, out offsetPlus);
            // TrimEnd drops the terminator, and any further trailing NULs too.
            return value == null ? null : new HostNameAddressChunkParameter(Encoding.ASCII.GetString(value).TrimEnd('\0'));
        }
    }

    /// <summary>
    /// Supported Address Types (12): a list of 16-bit address parameter types.
    /// </summary>
    internal class SupportedAddressTypesChunkParameter : TlvParameter
    {
        public int[] AddressTypes { get; private set; }

        public SupportedAddressTypesChunkParameter(int[] addressTypes)
        {
            Type = TlvParameterType.AddrTypes;
            AddressTypes = addressTypes;
        }

        public override byte[] GetBytes()
        {
            var value = new ByteCollection();
            foreach (int addressType in AddressTypes)
            {
                // Each type takes 2 bytes: three types give a 6-byte value and length 10, or 12
                // bytes with padding.
                value.AddRange(Binary.ToBytes16(addressType, false));
            }
            return GenericChunkParameter.Write(Type, value.ToArray());
        }

        public static SupportedAddressTypesChunkParameter ParseBytes(byte[] bytes, out int offsetPlus)
        {
            byte[] value = GenericChunkParameter.Read(bytes, out offsetPlus);
            if (value == null)
            {
                return null;
            }
            // Integer division drops an odd trailing byte, so a 7-byte value gives 3 types.
            var addressTypes = new int[value.Length / 2];
            for (int i = 0; i < addressTypes.Length; i++)
            {
                addressTypes[i] = Binary.FromBytes16(value, i * 2, false);
            }
            return new SupportedAddressTypesChunkParameter(addressTypes);
        }
    }

    /// <summary>
    /// Padding (0x8005, RFC 4820): zero bytes that are ignored.
    /// </summary>
    internal class PadChunkParameter : TlvParameter
    {
        public int PaddingLength { get; private set; }

        public PadChunkParameter(int paddingLength)
        {
            Type = TlvParameterType.Pad;
            PaddingLength = paddingLength;
        }

        public override byte[] GetBytes()
        {
            // Writes PaddingLength zero bytes as the value. A PaddingLength of 3 gives length 7
            // and 8 bytes in all.
            return GenericChunkParameter.Write(Type, new byte[PaddingLength]);
        }

        public static PadChunkParameter ParseBytes(byte[] bytes, out int offsetPlus)
        {
            byte[] value = GenericChunkParameter.Read(bytes, out offsetPlus);
            // Only the value's length is kept; its contents are not checked.
            return value == null ? null : new PadChunkParameter(value.Length);
        }
    }

    /// <summary>
    /// Forward-TSN-Supported (0xC000, RFC 3758): no value.
    /// </summary>
    internal class ForwardTsnSupportedChunkParameter : TlvParameter
    {
        public ForwardTsnSupportedChunkParameter()
        {
            Type = TlvParameterType.ForwardTsnSupported;
        }

        public override byte[] GetBytes()
        {
            // Header only: type 0xC000 with length 4.
            return GenericChunkParameter.Write(Type, new byte[0]);
        }

        public static ForwardTsnSupportedChunkParameter ParseBytes(byte[] bytes, out int offsetPlus)
        {
            byte[] value = GenericChunkParameter.Read(bytes, out offsetPlus);
            // Any value bytes are stepped over and dropped.
            return value == null ? null : new ForwardTsnSupportedChunkParameter();
        }
    }

    /// <summary>
    /// Supported Extensions (0x8008, RFC 5061): one byte for each chunk type supported.
    /// </summary>
    internal class SupportedExtensionsChunkParameter : TlvParameter
    {
        public byte[] SupportedChunkExtensions { get; private set; }

        public SupportedExtensionsChunkParameter(byte[] supportedChunkExtensions)
        {
            Type = TlvParameterType.SupportedExtensions;
            SupportedChunkExtensions = supportedChunkExtensions;
        }

        public override byte[] GetBytes()
        {
            // One byte per supported chunk type, written as given.
            return GenericChunkParameter.Write(Type, SupportedChunkExtensions);
        }

        public static SupportedExtensionsChunkParameter ParseBytes(byte[] bytes, out int offsetPlus)
        {
            byte[] value = GenericChunkParameter.Read(bytes, out offsetPlus);
            return value == null ? null : new SupportedExtensionsChunkParameter(value);
        }
    }

    /// <summary>
    /// Random (0x8002, RFC 4895): the random number used for AUTH keys.
    /// </summary>
    internal class RandomChunkParameter : TlvParameter
    {
        public byte[] RandomNumber { get; private set; }

        public RandomChunkParameter(byte[] randomNumber)
        {
            Type = TlvParameterType.Random;
            RandomNumber = randomNumber;
        }

        public override byte[] GetBytes()
        {
            // The random bytes are written and read back unchanged.
            return GenericChunkParameter.Write(Type, RandomNumber);
        }

        public static RandomChunkParameter ParseBytes(byte[] bytes, out int offsetPlus)
        {
            byte[] value = GenericChunkParameter.Read(bytes, out offsetPlus);
            return value == null ? null : new RandomChunkParameter(value);
        }
    }

    /// <summary>
    /// Requested HMAC Algorithm (0x8004, RFC 4895): a list of 16-bit HMAC identifiers.
    /// </summary>
    internal class RequestedHmacAlgorithmChunkParameter : TlvParameter
    {
        public int[] HmacIdentifiers { get; private set; }

        public RequestedHmacAlgorithmChunkParameter(int[] hmacIdentifiers)
        {
            Type = TlvParameterType.RequestedHmacAlgorithm;
            HmacIdentifiers = hmacIdentifiers;
        }

        public override byte[] GetBytes()
        {
            var value = new ByteCollection();
            foreach (int identifier in HmacIdentifiers)
            {
                // Each identifier takes 2 bytes, so two identifiers give length 8 and need no
                // padding.
                value.AddRange(Binary.ToBytes16(identifier, false));
            }
            return GenericChunkParameter.Write(Type, value.ToArray());
        }

        public static RequestedHmacAlgorithmChunkParameter ParseBytes(byte[] bytes, out int offsetPlus)
        {
            byte[] value = GenericChunkParameter.Read(bytes, out offsetPlus);
            if (value == null)
            {
                return null;
            }
            // As with address types, an odd trailing byte is dropped.
            var identifiers = new int[value.Length / 2];
            for (int i = 0; i < identifiers.Length; i++)
            {
                identifiers[i] = Binary.FromBytes16(value, i * 2, false);
            }
            return new RequestedHmacAlgorithmChunkParameter(identifiers);
        }
    }

    /// <summary>
    /// Chunk List (0x8003, RFC 4895): one byte for each chunk type that must be authenticated.
    /// </summary>
    internal class ChunkListChunkParameter : TlvParameter
    {
        public byte[] ChunkList { get; private set; }

        public ChunkListChunkParameter(byte[] chunkList)
        {
            Type = TlvParameterType.ChunkList;
            ChunkList = chunkList;
        }

        public override byte[] GetBytes()
        {
            // One byte per chunk type to be authenticated, copied through unchanged in both
            // directions.
            return GenericChunkParameter.Write(Type, ChunkList);
        }

        public static ChunkListChunkParameter ParseBytes(byte[] bytes, out int offsetPlus)
        {
            byte[] value = GenericChunkParameter.Read(bytes, out offsetPlus);
            return value == null ? null : new ChunkListChunkParameter(value);
        }
    }

    /// <summary>
    /// What RANDOM, HMAC-ALGO and CHUNKS negotiate for authenticated chunks (RFC 4895).
    /// </summary>
    internal class AuthenticatedChunksParameters
    {
        public bool AuthenticatedChunksSupportedByThisEndpoint { get; set; }
        public byte[] Random { get; set; }
        public int[] HmacIdentifiers { get; set; }
        public byte[] ChunksToBeAuthenticated { get; set; }

        /// <summary>
        /// The constructor stores all four values as given, without checking them against one
        /// another.
        /// </summary>
        public AuthenticatedChunksParameters(bool authenticatedChunksSupportedByThisEndpoint, byte[] random, int[] hmacIdentifiers, byte[] chunksToBeAuthenticated)
        {
            AuthenticatedChunksSupportedByThisEndpoint = authenticatedChunksSupportedByThisEndpoint;
            Random = random;
            HmacIdentifiers = hmacIdentifiers;
            ChunksToBeAuthenticated = chunksToBeAuthenticated;
        }
    }
}
