using System.Collections.Generic;

namespace VALMEBEX.IceLink.Dtls
{
    /// <summary>
    /// DTLS record content types (RFC 5246 section 6.2.1).
    /// </summary>
    internal enum ContentType
    {
        ChangeCipherSpec = 20,
        Handshake = 22
    }

    /// <summary>
    /// DTLS handshake message types (RFC 6347 section 4.3.2).
    /// </summary>
    internal enum HandshakeType
    {
        HelloRequest = 0,
        ClientHello = 1,
        HelloVerifyRequest = 3,
        ServerHelloDone = 14
    }

    /// <summary>
    /// One DTLS record of a datagram: a 13-byte header (type, version, epoch, sequence number,
    /// length) and its fragment. For a handshake record the message type is the fragment's first byte.
    /// </summary>
    internal class Message
    {
        public ContentType ContentType { get; private set; }

        public HandshakeType HandshakeType { get; private set; }

        /// <summary>
        /// The whole record, header included.
        /// </summary>
        public DataBuffer Raw { get; private set; }

        /// <summary>
        /// Splits a datagram into its records; a record cut short ends the list.
        /// </summary>
        public static Message[] ParseMultiple(DataBuffer buffer)
        {
            var messages = new List<Message>();
            int offset = 0;
            while (offset + 13 <= buffer.Length)
            {
                int length = buffer.Read16(offset + 11);
                if (offset + 13 + length > buffer.Length)
                {
                    break;
                }
                var message = new Message();
                message.ContentType = (ContentType)buffer.Read8(offset);
                if (message.ContentType == ContentType.Handshake && length > 0)
                {
                    message.HandshakeType = (HandshakeType)buffer.Read8(offset + 13);
                }
                message.Raw = buffer.Subset(offset, 13 + length);
                messages.Add(message);
                offset += 13 + length;
            }
            return messages.ToArray();
        }
    }
}
