using System;
using System.Text;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Utilities for working with UTF encoded strings.
    /// </summary>
    [ComVisible(true)]
    public class Utf8
    {
        /// <summary>
        /// Encode a string to bytes.
        /// </summary>
        /// <param name="input">The string to encode.</param>
        /// <returns>The encoded bytes.</returns>
        public static byte[] Encode(string input)
        {
            // A null input throws ArgumentNullException from the encoder.
            byte[] output = Encoding.UTF8.GetBytes(input);
            return output;
        }

        /// <summary>
        /// Gets the number of bytes in the UTF-8 encoded byte representation of the string.
        /// </summary>
        /// <param name="input">The string whose byte count to get.</param>
        /// <returns>The number of bytes in the UTF-8 encoded byte representation of the string.</returns>
        public static int GetByteCount(string input)
        {
            // Counts bytes without allocating the encoded array; matches the length Encode
            // returns.
            return Encoding.UTF8.GetByteCount(input);
        }

        /// <summary>
        /// Decode bytes to a string.
        /// </summary>
        /// <param name="input">The bytes to decode.</param>
        /// <returns>The decoded string.</returns>
        public static string Decode(byte[] input)
        {
            // A null array throws here when reading its Length.
            string output = Decode(input, 0, input.Length);
            return output;
        }

        /// <summary>
        /// Decode bytes to a string.
        /// </summary>
        /// <param name="input">The bytes to decode.</param>
        /// <param name="index">The index to start decoding at.</param>
        /// <param name="length">The length to decode.</param>
        /// <returns>The decoded string.</returns>
        public static string Decode(byte[] input, int index, int length)
        {
            // Invalid byte sequences decode to the replacement character rather than throwing.
            string output = Encoding.UTF8.GetString(input, index, length);
            return output;
        }

        /// <summary>
        /// Decode bytes to a string.
        /// </summary>
        /// <param name="buffer">The buffer to decode.</param>
        /// <returns>The decoded string.</returns>
        public static string Decode(DataBuffer buffer)
        {
            // Decodes only the buffer's window from Index for Length bytes, not the whole backing
            // array.
            string output = Decode(buffer.Data, buffer.Index, buffer.Length);
            return output;
        }
    }
}
