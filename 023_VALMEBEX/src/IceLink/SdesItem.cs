using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// A source description item.
    /// </summary>
    [ComVisible(true)]
    public class SdesItem
    {
        /// <summary>
        /// The fixed RTCP header length.
        /// </summary>
        public static int FixedPayloadHeaderLength { get { return 2; } } // type + length

        /// <summary>
        /// Gets the data buffer.
        /// </summary>
        /// <value>The data buffer.</value>
        public DataBuffer DataBuffer { get; private set; }

        /// <summary>
        /// Gets the type.
        /// </summary>
        /// <value>The type.</value>
        public int Type { get { return DataBuffer.Read8(0); } }

        /// <summary>
        /// Gets the length.
        /// </summary>
        /// <value>The length.</value>
        public int Length { get { return DataBuffer.Read8(1); } }

        /// <summary>
        /// Gets the text.
        /// </summary>
        /// <value>The text.</value>
        public string Text { get { return Utf8.Decode(DataBuffer.Subset(2, Length).ToArray()); } }

        /// <summary>
        /// Initializes a new instance of the <see cref="SdesItem" /> class using the specified type and text.
        /// </summary>
        /// <param name="type">The type.</param>
        /// <param name="text">The text.</param>
        public SdesItem(int type, string text)
        {
            if (text == null)
            {
                throw new Exception("SDES item text cannot be null.");
            }

            var data = Utf8.Encode(text);
            var length = data.Length;
            // The length is stored in one byte, so the encoded UTF-8 text, not the character
            // count, is limited to 255 bytes.
            if (length > 255)
            {
                throw new Exception("Cannot serialize an RTCP SDES chunk item with more than 255 bytes of text. Text string too long.");
            }

            DataBuffer = DataBuffer.Allocate(FixedPayloadHeaderLength + length);

            DataBuffer.Write8(type, 0); // type
            DataBuffer.Write8(length, 1); // length
            // The text follows the 2-byte type and length header directly; no padding is added at
            // the item level.
            DataBuffer.WriteBytes(data, 2);
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="SdesItem" /> class using the specified buffer.
        /// </summary>
        /// <param name="buffer">The buffer.</param>
        public SdesItem(DataBuffer buffer)
        {
            // The buffer is used as given. Type, Length and Text are read from it on every access.
            DataBuffer = buffer;
        }
    }
}
