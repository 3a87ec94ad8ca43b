using System;

namespace VALMEBEX.IceLink.Stun
{
    /// <summary>
    /// Represents a STUN message-integrity attribute.
    /// </summary>
#if !SILVERLIGHT
    [System.Runtime.InteropServices.ComVisible(true)]
#endif
    public class MessageIntegrityAttribute : Attribute
    {
        private const int MessageHeaderSize = 20;

        private byte[] KeyBuffer
        {
            get;
            set;
        }

        private DataBuffer ValueBuffer
        {
            get;
            set;
        }

        /// <summary>
        /// The original message buffer.
        /// </summary>
        public DataBuffer MessageBuffer
        {
            get;
            set;
        }

        /// <summary>
        /// Gets the type value. See RFC 5389 section 18.2.
        /// </summary>
        public override int TypeValue
        {
            get { return Attribute.MessageIntegrityType; }
        }

        MessageIntegrityAttribute()
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="MessageIntegrityAttribute"/> class.
        /// </summary>
        public MessageIntegrityAttribute(byte[] keyBuffer)
        {
            KeyBuffer = keyBuffer;
        }

        /// <summary>
        /// Creates an attribute using the specified buffer.
        /// </summary>
        /// <param name="buffer"></param>
        /// <param name="offset"></param>
        /// <param name="length"></param>
        /// <param name="messageBuffer"></param>
        public static MessageIntegrityAttribute ReadValueFrom(DataBuffer buffer, int offset, int length, DataBuffer messageBuffer)
        {
            var attribute = new MessageIntegrityAttribute();
            attribute.ValueBuffer = buffer.Subset(offset, length);
            attribute.MessageBuffer = messageBuffer;
            return attribute;
        }

        /// <summary>
        /// Sees if the integrity is correct.
        /// </summary>
        /// <param name="keyBuffer"></param>
        public bool IsValid(byte[] keyBuffer)
        {
            if (MessageBuffer == null)
            {
                throw new Exception("Message buffer must be set before writing message-integrity attribute.");
            }

            var lengthOffset = 2;

            var tempMessageLength = MessageBuffer.Read16(lengthOffset);

            try
            {
                MessageBuffer.Write16(MessageBuffer.Length - MessageHeaderSize + GetLength(), lengthOffset);

                return ValueBuffer != null 
                    && ValueBuffer.SequenceEquals(MacContextBase.Compute(MacType.HmacSha1, DataBuffer.Wrap(keyBuffer), MessageBuffer));
            }
            finally
            {
                MessageBuffer.Write16(tempMessageLength, lengthOffset);
            }
        }

        /// <summary>
        /// Gets the value length in bytes.
        /// </summary>
        protected override int GetValueLength()
        {
            return MessageHeaderSize;
        }

        /// <summary>
        /// Writes the value to the buffer.
        /// </summary>
        /// <param name="buffer"></param>
        /// <param name="offset"></param>
        protected override void WriteValueTo(DataBuffer buffer, int offset)
        {
            if (KeyBuffer == null)
            {
                throw new Exception("Key buffer must be set before writing message-integrity attribute.");
            }
            if (MessageBuffer == null)
            {
                throw new Exception("Message buffer must be set before writing message-integrity attribute.");
            }

            // "The text used as input to HMAC is the STUN message, including the header, 
            // up to and including the attribute preceding the MESSAGE-INTEGRITY attribute. 
            // The Length field of the STUN message header is adjusted to point to the end 
            // of the MESSAGE-INTEGRITY attribute."
            var lengthOffset = 2;
            var tempMessageLength = MessageBuffer.Read16(lengthOffset);

            // Remove the message header size so is just the size of the message.
            try
            {
                MessageBuffer.Write16(MessageBuffer.Length - MessageHeaderSize + GetLength(), lengthOffset);

                // Write the actual check
                buffer.Write(MacContextBase.Compute(MacType.HmacSha1, DataBuffer.Wrap(KeyBuffer), MessageBuffer), offset);
            }
            finally
            {
                MessageBuffer.Write16(tempMessageLength, lengthOffset);
            }
        }

        /// <summary>
        /// Returns a friendly description of the attribute.
        /// </summary>
        public override string ToString()
        {
            return "MESSAGE-INTEGRITY";
        }
    }
}
