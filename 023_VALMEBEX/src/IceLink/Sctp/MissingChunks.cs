/*
 * Encodes and decodes SCTP chunks, the packet common header and error causes. Chunk.ParseBytes
 * reads the type byte and hands a copy of the remaining bytes to the matching type's ParseBytes;
 * any other type is kept as raw bytes. The parsers that read fields catch their own exceptions and
 * return null with offsetPlus 0. Otherwise they report how many bytes they used, so a caller can
 * step to the next item. Each GetBytes builds the same layout its parser reads, padded to 4 bytes.
 * DataChunk also supplies 32-bit TSN and 16-bit SSN wrap-around arithmetic, which GapAckBlock
 * mirrors for its offsets.
 */
using System;
using System.Collections.Generic;
using System.Text;

namespace VALMEBEX.IceLink.Sctp
{
    /// <summary>
    /// Chunk type codes (RFC 4960 section 3.2, RFC 3758, RFC 4895, RFC 5061, RFC 6525, RFC 4820).
    /// </summary>
    internal class ChunkType
    {
        public const byte Data = 0;
        public const byte Initiation = 1;
        public const byte InitiationAck = 2;
        public const byte Sack = 3;
        public const byte Heartbeat = 4;
        public const byte HeartbeatAck = 5;
        public const byte Abort = 6;
        public const byte Shutdown = 7;
        public const byte ShutdownAck = 8;
        public const byte Error = 9;
        public const byte CookieEcho = 10;
        public const byte CookieAck = 11;
        public const byte ShutdownComplete = 14;
        /// <summary>
        /// Auth, AsConfAck, ReConfig and AsConf have no case in Chunk.ParseBytes, so they come back
        /// as unrecognized raw chunks.
        /// </summary>
        public const byte Auth = 15;
        /// <summary>
        /// From 128 up the 0x80 bit is set, so an unrecognized chunk of these types is skipped
        /// rather than stopping the packet. 192 and 193 also have 0x40 set and so are reported.
        /// </summary>
        public const byte AsConfAck = 128;
        public const byte ReConfig = 130;
        public const byte Pad = 132;
        public const byte ForwardCumulativeTSN = 192;
        public const byte AsConf = 193;
    }

    /// <summary>
    /// Error cause codes (RFC 4960 section 3.3.10).
    /// </summary>
    internal class ProtocolError
    {
        /// <summary>
        /// ErrorCause.ParseBytes builds a typed subclass for these three codes only; any other code
        /// stays a plain ErrorCause.
        /// </summary>
        public const int StaleCookie = 3;
        public const int UnrecognizedChunkType = 6;
        public const int UnrecognizedParameters = 8;
    }

    /// <summary>
    /// A chunk: type, flags, 16-bit length and value, padded to 4 bytes. A chunk of an unknown type
    /// keeps its bytes so it can be reported back.
    /// </summary>
    internal class Chunk
    {
        /// <summary>
        /// Set only by the default branch of ParseBytes, so a plain Chunk made any other way
        /// returns null from GetBytes.
        /// </summary>
        private byte[] _Bytes;

        public byte Type { get; set; }

        /// <summary>
        /// True only for chunks kept through that default branch; the subclass constructors here
        /// set it false.
        /// </summary>
        public bool Unrecognized { get; set; }

        /// <summary>
        /// The two high bits of the type say what to do with an unrecognized chunk: 0x80 clear
        /// means stop processing the packet, 0x40 set means report it.
        /// </summary>
        public bool DoNotProcessFurtherChunksIfItIsNotRecognized
        {
            // Type 9 has both bits clear, so this is true and the report flag is false. Type 193
            // (0xC1) has both bits set, so this is false and the report flag is true.
            get { return (Type & 0x80) != 0x80; }
        }

        public bool ReportToSenderIfItIsNotRecognized
        {
            get { return (Type & 0x40) == 0x40; }
        }

        public virtual byte[] GetBytes()
        {
            return _Bytes;
        }

        /// <summary>
        /// Parses the chunk at startIndex and sets offsetPlus to its length rounded up to 4, which
        /// is the step to the next chunk. If startIndex equals value.Length the copy is empty, and
        /// reading bytes[0] throws, giving null with offsetPlus 0.
        /// </summary>
        public static Chunk ParseBytes(byte[] value, int startIndex, out int offsetPlus)
        {
            try
            {
                // Copying the rest of the buffer lets each type parser read its chunk from index
                // 0.
                byte[] bytes = new byte[value.Length - startIndex];
                BitAssistant.Copy(value, startIndex, bytes, 0, bytes.Length);

                Chunk chunk;
                switch (bytes[0])
                {
                    case ChunkType.Data: chunk = DataChunk.ParseBytes(bytes, out offsetPlus); break;
                    case ChunkType.Initiation: chunk = InitChunk.ParseBytes(bytes, out offsetPlus); break;
                    case ChunkType.InitiationAck: chunk = InitAckChunk.ParseBytes(bytes, out offsetPlus); break;
                    case ChunkType.Sack: chunk = SackChunk.ParseBytes(bytes, out offsetPlus); break;
                    case ChunkType.Heartbeat: chunk = HeartbeatChunk.ParseBytes(bytes, out offsetPlus); break;
                    case ChunkType.HeartbeatAck: chunk = HeartbeatAckChunk.ParseBytes(bytes, out offsetPlus); break;
                    case ChunkType.Abort: chunk = AbortChunk.ParseBytes(bytes, out offsetPlus); break;
                    case ChunkType.Shutdown: chunk = ShutdownChunk.ParseBytes(bytes, out offsetPlus); break;
                    case ChunkType.ShutdownAck: chunk = ShutdownAckChunk.ParseBytes(bytes, out offsetPlus); break;
                    case ChunkType.Error: chunk = ErrorChunk.ParseBytes(bytes, out offsetPlus); break;
                    case ChunkType.CookieEcho: chunk = CookieEchoChunk.ParseBytes(bytes, out offsetPlus); break;
                    case ChunkType.CookieAck: chunk = CookieAckChunk.ParseBytes(bytes, out offsetPlus); break;
                    case ChunkType.ShutdownComplete: chunk = ShutdownCompleteChunk.ParseBytes(bytes, out offsetPlus); break;
                    case ChunkType.ForwardCumulativeTSN: chunk = ForwardTsnChunk.ParseBytes(bytes, out offsetPlus); break;
                    case ChunkType.Pad: chunk = PadChunk.ParseBytes(bytes, out offsetPlus); break;
                    default:
                        // The length field counts the 4-byte header but not padding, so exactly
                        // the chunk's own bytes are kept, ready to be echoed in an Unrecognized
                        // Chunk Type cause.
                        int length = Binary.FromBytes16(bytes, 2, false);
                        chunk = new Chunk();
                        chunk.Type = bytes[0];
                        chunk.Unrecognized = true;
                        chunk._Bytes = new byte[length];
                        BitAssistant.Copy(bytes, 0, chunk._Bytes, 0, length);
                        offsetPlus = length;
                        break;
                }
                // Type parsers return their unpadded length, or null with 0 on failure, so padding
                // is added only for a parsed chunk. A DATA chunk of length 21 gives 24; one of
                // length 24 stays 24.
                if (chunk != null && offsetPlus % 4 != 0)
                {
                    offsetPlus += 4 - offsetPlus % 4;
                }
                return chunk;
            }
            catch (Exception)
            {
                offsetPlus = 0;
                return null;
            }
        }
    }

    /// <summary>
    /// A chunk that is queued for sending apart from DATA, and that may be resent until answered.
    /// </summary>
    internal abstract class ControlChunk : Chunk
    {
        public bool CanBundleWithDataAndSackChunks { get; set; }

        public ScheduledItem ResendScheduledItem { get; set; }
    }

    /// <summary>
    /// The 12-byte common header: source port, destination port, verification tag, checksum.
    /// </summary>
    internal class CommonHeader
    {
        public int SourcePort { get; set; }
        public int DestinationPort { get; set; }
        /// <summary>
        /// Held as long so an unsigned 32-bit value from the wire stays positive.
        /// </summary>
        public long VerificationTag { get; set; }
        public long Checksum { get; set; }

        public CommonHeader(int sourcePort, int destinationPort, long verificationTag)
        {
            SourcePort = sourcePort;
            DestinationPort = destinationPort;
            VerificationTag = verificationTag;
        }

        /// <summary>
        /// The checksum is written as zero; Packet fills it in over the whole packet.
        /// </summary>
        public byte[] GetBytes()
        {
            var bytes = new ByteCollection();
            // Ports, tag and zero checksum make 2+2+4+4 = 12 bytes, the same size ParseBytes
            // consumes.
            bytes.AddRange(Binary.ToBytes16(SourcePort, false));
            bytes.AddRange(Binary.ToBytes16(DestinationPort, false));
            bytes.AddRange(Binary.ToBytes32(VerificationTag, false));
            bytes.AddRange(Binary.ToBytes32(0, false));
            return bytes.ToArray();
        }

        public static CommonHeader ParseBytes(byte[] bytes, out int offsetPlus)
        {
            try
            {
                // Fields are read at offsets 0, 2, 4 and 8 of the array itself, so bytes must
                // begin at the packet start. Any exception while reading yields null with
                // offsetPlus 0.
                var header = new CommonHeader(Binary.FromBytes16(bytes, 0, false), Binary.FromBytes16(bytes, 2, false), Binary.FromBytes32(bytes, 4, false));
                header.Checksum = Binary.FromBytes32(bytes, 8, false);
                offsetPlus = 12;
                return header;
            }
            catch (Exception)
            {
                offsetPlus = 0;
                return null;
            }
        }
    }

    /// <summary>
    /// DATA chunk (RFC 4960 section 3.3.1, I bit from RFC 7053). Also holds the serial-number
    /// arithmetic for 32-bit TSNs and 16-bit SSNs (RFC 1982).
    /// </summary>
    internal class DataChunk : Chunk
    {
        /// <summary>
        /// TSN and PPID are held as long so their unsigned 32-bit values stay positive; stream
        /// identifier and SSN are 16-bit.
        /// </summary>
        public bool Unordered { get; set; }
        public bool Beginning { get; set; }
        public bool Ending { get; set; }
        public bool SackImmediately { get; set; }
        public long Tsn { get; set; }
        public int StreamIdentifier { get; set; }
        public int StreamSequenceNumber { get; set; }
        public long PayloadProtocolIdentifier { get; set; }
        public byte[] UserData { get; set; }

        /// <summary>
        /// Acked, Raised, TransmissionTime and Message are local bookkeeping. Neither GetBytes nor
        /// ParseBytes touches them, and the constructor starts TransmissionTime at -1.
        /// </summary>
        public bool Acked { get; set; }
        public bool Raised { get; set; }
        public long TransmissionTime { get; set; }
        public Message Message { get; set; }

        public DataChunk(bool unordered, bool beginning, bool ending, long tsn, int streamIdentifier, int streamSequenceNumber, long payloadProtocolIdentifier, byte[] userData, bool sackImmediately)
        {
            Type = ChunkType.Data;
            Unordered = unordered;
            Beginning = beginning;
            Ending = ending;
            Tsn = tsn;
            StreamIdentifier = streamIdentifier;
            StreamSequenceNumber = streamSequenceNumber;
            PayloadProtocolIdentifier = payloadProtocolIdentifier;
            UserData = userData;
            SackImmediately = sackImmediately;
            TransmissionTime = -1;
            Unrecognized = false;
        }

        public override byte[] GetBytes()
        {
            var bytes = new ByteCollection();
            bytes.Add(Type);
            // Flag bits are I 0x08, U 0x04, B 0x02 and E 0x01. An unordered message in one chunk
            // without an immediate SACK gives 0x07.
            bytes.Add((byte)((SackImmediately ? 0x08 : 0) | (Unordered ? 0x04 : 0) | (Beginning ? 0x02 : 0) | (Ending ? 0x01 : 0)));
            // 16 is the 4-byte chunk header plus TSN, stream identifier, SSN and PPID (4+2+2+4).
            // Padding is left out, so 5 bytes of user data give 21 here and 24 bytes in all after
            // the loop below.
            bytes.AddRange(Binary.ToBytes16(16 + UserData.Length, false));
            bytes.AddRange(Binary.ToBytes32(Tsn, false));
            bytes.AddRange(Binary.ToBytes16(StreamIdentifier, false));
            bytes.AddRange(Binary.ToBytes16(StreamSequenceNumber, false));
            bytes.AddRange(Binary.ToBytes32(PayloadProtocolIdentifier, false));
            bytes.AddRange(UserData);
            while (bytes.Count % 4 != 0)
            {
                bytes.Add(0);
            }
            return bytes.ToArray();
        }

        public static DataChunk ParseBytes(byte[] bytes, out int offsetPlus)
        {
            try
            {
                int flags = bytes[1];
                int length = Binary.FromBytes16(bytes, 2, false);
                // A length below 16 makes this size negative, which throws and ends in the catch
                // with null. User data starts after the 16-byte fixed part.
                var userData = new byte[length - 16];
                BitAssistant.Copy(bytes, 16, userData, 0, userData.Length);
                // Flags are read back from the same bit positions GetBytes writes them to; the
                // fields sit at offsets 4, 8, 10 and 12.
                var chunk = new DataChunk((flags & 0x04) != 0, (flags & 0x02) != 0, (flags & 0x01) != 0, Binary.FromBytes32(bytes, 4, false),
                    Binary.FromBytes16(bytes, 8, false), Binary.FromBytes16(bytes, 10, false), Binary.FromBytes32(bytes, 12, false), userData, (flags & 0x08) != 0);
                // Unpadded; Chunk.ParseBytes rounds it up to 4.
                offsetPlus = length;
                return chunk;
            }
            catch (Exception)
            {
                offsetPlus = 0;
                return null;
            }
        }

        /// <summary>
        /// Returns 0 when the TSNs are equal, 1 when the first is later and 2 when it is earlier.
        /// </summary>
        public static int CompareTsns(long tsn1, long tsn2)
        {
            if (tsn1 == tsn2)
            {
                return 0;
            }
            // tsn1 counts as later when it is ahead of tsn2 by less than 2^31, counting forward
            // with wrap-around. CompareTsns(5, 0xFFFFFFF0) is 1, because the plain gap 0xFFFFFFEB
            // exceeds 2^31 and so 5 is read as lying after the wrap; CompareTsns(0xFFFFFFF0, 5) is
            // 2. At exactly 0x80000000 apart neither test holds, and 2 comes back for either
            // order.
            if ((tsn1 < tsn2 && tsn2 - tsn1 > 0x80000000L) || (tsn1 > tsn2 && tsn1 - tsn2 < 0x80000000L))
            {
                return 1;
            }
            return 2;
        }

        public static long MaxTsns(long tsn1, long tsn2)
        {
            // Equal TSNs return tsn1. MaxTsns(0xFFFFFFFF, 2) is 2, since 2 follows after the wrap.
            return CompareTsns(tsn1, tsn2) == 2 ? tsn2 : tsn1;
        }

        public static long MinTsns(long tsn1, long tsn2)
        {
            // By the same rule, MinTsns(0xFFFFFFFF, 2) is 0xFFFFFFFF.
            return CompareTsns(tsn1, tsn2) == 1 ? tsn2 : tsn1;
        }

        public static long IncrementTSN(long tsn)
        {
            // The mask keeps the value in 32 bits, so 0xFFFFFFFF steps to 0; in DecrementTSN, 0
            // steps back to 0xFFFFFFFF.
            return (tsn + 1) & 0xFFFFFFFFL;
        }

        public static long DecrementTSN(long tsn)
        {
            return (tsn - 1) & 0xFFFFFFFFL;
        }

        public static int IncrementSSN(int ssn)
        {
            // 16-bit wrap: 0xFFFF steps to 0.
            return (ssn + 1) & 0xFFFF;
        }
    }

    /// <summary>
    /// One gap ack block of a SACK. It holds absolute TSNs; on the wire start and end are 16-bit
    /// offsets from the cumulative TSN ack.
    /// </summary>
    internal class GapAckBlock
    {
        public long AbsoluteGapAckBlockStart { get; set; }
        public long AbsoluteGapAckBlockEnd { get; set; }

        public GapAckBlock(long absoluteStart, long absoluteEnd)
        {
            AbsoluteGapAckBlockStart = absoluteStart;
            AbsoluteGapAckBlockEnd = absoluteEnd;
        }

        public byte[] GetBytes(long cumulativeTsnAck)
        {
            var bytes = new ByteCollection();
            // Subtracting in long and masking gives the forward distance across the wrap. A
            // cumulative ack of 0xFFFFFFFE and a start of 1 give offset 3.
            bytes.AddRange(Binary.ToBytes16((int)((AbsoluteGapAckBlockStart - cumulativeTsnAck) & 0xFFFFFFFFL), false));
            bytes.AddRange(Binary.ToBytes16((int)((AbsoluteGapAckBlockEnd - cumulativeTsnAck) & 0xFFFFFFFFL), false));
            return bytes.ToArray();
        }

        public static GapAckBlock ParseBytes(byte[] bytes, int startIndex, long cumulativeTsnAck, out int offsetPlus)
        {
            try
            {
                // Inverse of GetBytes: 0xFFFFFFFE plus offset 3 is 0x100000001, which the mask
                // brings back to TSN 1.
                long start = (cumulativeTsnAck + Binary.FromBytes16(bytes, startIndex, false)) & 0xFFFFFFFFL;
                long end = (cumulativeTsnAck + Binary.FromBytes16(bytes, startIndex + 2, false)) & 0xFFFFFFFFL;
                // A block is always 4 bytes: two 16-bit offsets.
                offsetPlus = 4;
                return new GapAckBlock(start, end);
            }
            catch (Exception)
            {
                offsetPlus = 0;
                return null;
            }
        }
    }

    /// <summary>
    /// COOKIE ECHO chunk: the state cookie from the INIT ACK, sent back unchanged.
    /// </summary>
    internal class CookieEchoChunk : ControlChunk
    {
        public byte[] CookieBytes { get; set; }

        public CookieEchoChunk(byte[] cookieBytes)
        {
            Type = ChunkType.CookieEcho;
            CookieBytes = cookieBytes;
            // Both cookie chunks here mark themselves as bundlable with DATA and SACK.
            CanBundleWithDataAndSackChunks = true;
            Unrecognized = false;
        }

        public override byte[] GetBytes()
        {
            var bytes = new ByteCollection();
            bytes.Add(Type);
            bytes.Add(0);
            // Length is the header plus the cookie, without padding. ParseBytes reads the same
            // field back and returns it unpadded.
            bytes.AddRange(Binary.ToBytes16(4 + CookieBytes.Length, false));
            bytes.AddRange(CookieBytes);
            while (bytes.Count % 4 != 0)
            {
                bytes.Add(0);
            }
            return bytes.ToArray();
        }

        public static CookieEchoChunk ParseBytes(byte[] bytes, out int offsetPlus)
        {
            try
            {
                int length = Binary.FromBytes16(bytes, 2, false);
                // A length below 4 gives a negative size and throws, so the result is null.
                var cookie = new byte[length - 4];
                BitAssistant.Copy(bytes, 4, cookie, 0, cookie.Length);
                offsetPlus = length;
                return new CookieEchoChunk(cookie);
            }
            catch (Exception)
            {
                offsetPlus = 0;
                return null;
            }
        }
    }

    /// <summary>
    /// COOKIE ACK chunk: type, flags and a length of 4.
    /// </summary>
    internal class CookieAckChunk : ControlChunk
    {
        public CookieAckChunk()
        {
            Type = ChunkType.CookieAck;
            CanBundleWithDataAndSackChunks = true;
            Unrecognized = false;
        }

        public override byte[] GetBytes()
        {
            // Type, zero flags and a 16-bit length of 4.
            return new byte[] { Type, 0, 0, 4 };
        }

        public static CookieAckChunk ParseBytes(byte[] bytes, out int offsetPlus)
        {
            // Nothing in bytes is read; the step is always 4.
            offsetPlus = 4;
            return new CookieAckChunk();
        }
    }

    /// <summary>
    /// An error cause: 16-bit code, 16-bit length and cause information, padded to 4 bytes. A cause
    /// of another code keeps its information bytes.
    /// </summary>
    internal class ErrorCause
    {
        public int CauseCode { get; protected set; }

        public byte[] CauseInformation { get; protected set; }

        protected ErrorCause(int causeCode)
        {
            CauseCode = causeCode;
        }

        /// <summary>
        /// Subclasses rebuild the information from their own fields. The base returns what was
        /// parsed, or an empty array for a cause built without any.
        /// </summary>
        protected virtual byte[] GetCauseInformation()
        {
            return CauseInformation ?? new byte[0];
        }

        public byte[] GetBytes()
        {
            byte[] information = GetCauseInformation();
            var bytes = new ByteCollection();
            bytes.AddRange(Binary.ToBytes16(CauseCode, false));
            // Length counts the 4-byte cause header and the information, not the padding added
            // below.
            bytes.AddRange(Binary.ToBytes16(4 + information.Length, false));
            bytes.AddRange(information);
            while (bytes.Count % 4 != 0)
            {
                bytes.Add(0);
            }
            return bytes.ToArray();
        }

        public static ErrorCause ParseBytes(byte[] bytes, int startIndex, out int offsetPlus)
        {
            try
            {
                int code = Binary.FromBytes16(bytes, startIndex, false);
                int length = Binary.FromBytes16(bytes, startIndex + 2, false);
                // startIndex lets several causes be read from one buffer. A length below 4 gives a
                // negative size and throws, so the result is null.
                var information = new byte[length - 4];
                BitAssistant.Copy(bytes, startIndex + 4, information, 0, information.Length);

                ErrorCause cause;
                if (code == ProtocolError.UnrecognizedChunkType)
                {
                    int chunkLength;
                    // The information of cause 6 is a whole chunk, so it goes back through
                    // Chunk.ParseBytes and a known type comes back as its subclass. The step count
                    // is not needed.
                    cause = new UnrecognizedChunkType(Chunk.ParseBytes(information, 0, out chunkLength));
                }
                else if (code == ProtocolError.UnrecognizedParameters)
                {
                    var parameters = new List<TlvParameter>();
                    int offset = 0;
                    while (offset < information.Length)
                    {
                        int parameterLength;
                        TlvParameter parameter = TlvParameter.ParseBytes(information, offset, out parameterLength);
                        // Stopping on null or a zero step keeps a malformed parameter from looping
                        // forever; parameters read before it are kept.
                        if (parameter == null || parameterLength == 0)
                        {
                            break;
                        }
                        parameters.Add(parameter);
                        offset += parameterLength;
                    }
                    cause = new UnrecognizedParameters(parameters.ToArray());
                }
                else if (code == ProtocolError.StaleCookie)
                {
                    // The wire holds microseconds. Dividing by 1000 gives milliseconds, and
                    // negating turns how long ago the cookie expired into the expiry-minus-now
                    // form the constructor takes. 5999 microseconds gives -5, which is sent back
                    // as 5000.
                    cause = new StaleCookieError(-(Binary.FromBytes32(information, 0, false) / 1000));
                }
                else
                {
                    cause = new ErrorCause(code);
                }
                // Every cause keeps its raw information, but only a plain ErrorCause sends it
                // back; the three subclasses override GetCauseInformation.
                cause.CauseInformation = information;
                // The step includes padding: a cause of length 7 steps 8, and one of length 8 also
                // steps 8.
                offsetPlus = length + (4 - length % 4) % 4;
                return cause;
            }
            catch (Exception)
            {
                offsetPlus = 0;
                return null;
            }
        }
    }

    /// <summary>
    /// Unrecognized Chunk Type cause (6): carries the chunk as it was received.
    /// </summary>
    internal class UnrecognizedChunkType : ErrorCause
    {
        public Chunk UnrecognizedChunk { get; private set; }

        public UnrecognizedChunkType(Chunk unrecognizedChunk)
            : base(ProtocolError.UnrecognizedChunkType)
        {
            UnrecognizedChunk = unrecognizedChunk;
        }

        protected override byte[] GetCauseInformation()
        {
            // For a chunk kept through the default branch of Chunk.ParseBytes, these are exactly
            // the received chunk bytes, without padding.
            return UnrecognizedChunk.GetBytes();
        }
    }

    /// <summary>
    /// Unrecognized Parameters cause (8): carries the parameters as they were received.
    /// </summary>
    internal class UnrecognizedParameters : ErrorCause
    {
        public TlvParameter[] Parameters { get; private set; }

        public UnrecognizedParameters(TlvParameter[] parameters)
            : base(ProtocolError.UnrecognizedParameters)
        {
            Parameters = parameters;
        }

        protected override byte[] GetCauseInformation()
        {
            // The parameters' own encodings are joined one after another; for the parameter types
            // shown, each comes out already padded to 4 bytes.
            var bytes = new ByteCollection();
            foreach (var parameter in Parameters)
            {
                bytes.AddRange(parameter.GetBytes());
            }
            return bytes.ToArray();
        }
    }

    /// <summary>
    /// Stale Cookie Error cause (3). It is built from the cookie's expiry time minus now in
    /// milliseconds and sends how long ago it expired in microseconds.
    /// </summary>
    internal class StaleCookieError : ErrorCause
    {
        public long Staleness { get; private set; }

        public StaleCookieError(long staleness)
            : base(ProtocolError.StaleCookie)
        {
            Staleness = staleness;
        }

        protected override byte[] GetCauseInformation()
        {
            // The mask keeps the 32-bit two's-complement form, so a Staleness of -5 is sent as
            // 5000 microseconds.
            return Binary.ToBytes32((-Staleness * 1000) & 0xFFFFFFFFL, false);
        }
    }
}
