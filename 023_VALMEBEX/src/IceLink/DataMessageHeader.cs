/*
 * Builds and parses the optional header elements of a data message, where each one is a type byte,
 * a 16-bit value length and the value. Each element subclass gives its type, its value length and
 * how it writes that value; Element.GetBytes writes the shared prefix around it. ParseBytes reads
 * one element at an offset and reports how many bytes it took, so a caller can walk a run of
 * elements one after another.
 */
namespace VALMEBEX.IceLink
{
    /// <summary>
    /// The header elements of a data message. Each element is one type byte, a 16-bit value
    /// length and the value.
    /// </summary>
    internal static class DataMessageHeader
    {
        internal enum Type
        {
            TimeToLive = 1,
            ConnectionId = 2,
            DeliveryAttempts = 3
        }

        internal abstract class Element
        {
            /// <summary>
            /// One byte for the type plus two for the value length.
            /// </summary>
            private const int PrefixLength = 3;

            public abstract Type Type { get; }

            protected abstract int ValueLength { get; }

            protected abstract void WriteValue(DataBuffer buffer, int offset);

            /// <summary>
            /// The length of the element on the wire.
            /// </summary>
            public int Length
            {
                get { return PrefixLength + ValueLength; }
            }

            /// <summary>
            /// For example, a ConnectionIdElement for "ab" gives 5 bytes: type 2, value length 2,
            /// then the two UTF-8 bytes.
            /// </summary>
            public DataBuffer GetBytes()
            {
                var buffer = DataBuffer.Allocate(Length);
                buffer.Write8((int)Type, 0);
                buffer.Write16(ValueLength, 1);
                WriteValue(buffer, PrefixLength);
                return buffer;
            }

            /// <summary>
            /// Reads the element at offset. Returns null for an unknown type; length is the bytes
            /// the element takes either way.
            /// </summary>
            public static Element ParseBytes(DataBuffer buffer, int offset, out int length)
            {
                // Any type byte casts to the enum, so a value outside 1 to 3 reaches the default
                // case rather than failing here.
                var type = (Type)buffer.Read8(offset);
                var valueLength = buffer.Read16(offset + 1);
                var valueOffset = offset + PrefixLength;
                // This is set before the switch, so even for a null (unknown) result the caller
                // can skip past the element by its declared value length.
                length = PrefixLength + valueLength;
                switch (type)
                {
                    case Type.TimeToLive:
                        // The value is read as a fixed 8 bytes at the value offset; valueLength is
                        // used only for the returned length.
                        return new TimeToLiveElement(buffer.Read64(valueOffset));
                    case Type.ConnectionId:
                        // A zero-length value reads back as null, which matches the constructor's
                        // encoding of a null id as no bytes.
                        return new ConnectionIdElement(valueLength == 0 ? null : buffer.ReadUtf8String(valueOffset, valueLength));
                    case Type.DeliveryAttempts:
                        // The 32-bit read is narrowed to int, matching the Write32 of the int in
                        // WriteValue.
                        return new DeliveryAttemptsElement((int)buffer.Read32(valueOffset));
                    default:
                        return null;
                }
            }
        }

        internal class TimeToLiveElement : Element
        {
            public long TimeToLive { get; private set; }

            public TimeToLiveElement(long timeToLive)
            {
                TimeToLive = timeToLive;
            }

            public override Type Type
            {
                get { return Type.TimeToLive; }
            }

            protected override int ValueLength
            {
                get { return 8; }
            }

            protected override void WriteValue(DataBuffer buffer, int offset)
            {
                buffer.Write64(TimeToLive, offset);
            }
        }

        internal class ConnectionIdElement : Element
        {
            private byte[] _Bytes;

            public string ConnectionId { get; private set; }

            public ConnectionIdElement(string connectionId)
            {
                ConnectionId = connectionId;
                // The bytes are encoded once here, so ValueLength and WriteValue agree on the same
                // array.
                _Bytes = connectionId == null ? new byte[0] : Utf8.Encode(connectionId);
            }

            public override Type Type
            {
                get { return Type.ConnectionId; }
            }

            protected override int ValueLength
            {
                get { return _Bytes.Length; }
            }

            protected override void WriteValue(DataBuffer buffer, int offset)
            {
                buffer.WriteBytes(_Bytes, offset);
            }
        }

        internal class DeliveryAttemptsElement : Element
        {
            public int DeliveryAttempts { get; private set; }

            public DeliveryAttemptsElement(int deliveryAttempts)
            {
                DeliveryAttempts = deliveryAttempts;
            }

            public override Type Type
            {
                get { return Type.DeliveryAttempts; }
            }

            protected override int ValueLength
            {
                get { return 4; }
            }

            protected override void WriteValue(DataBuffer buffer, int offset)
            {
                buffer.Write32(DeliveryAttempts, offset);
            }
        }
    }
}
