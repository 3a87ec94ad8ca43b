/*
 * Represents an SCTP PAD chunk whose content is only zero bytes, built from a requested total
 * length and read back from a received length field.
 */
using System;

namespace VALMEBEX.IceLink.Sctp
{
    internal class PadChunk : Chunk
    {
        private int _length = 4;

        /// <summary>
        /// Lengths from 4 to 65535 are accepted, and any other value throws.
        /// </summary>
        public PadChunk(int length)
        {
            //PAD chunks must be a minimum of 4 bytes; GetBytes pads other lengths to a multiple of 4.
            if ((length > 3) && (length < 65536))
            {
                _length = length;
            }
            else
            {
                throw new Exception("Valid padding chunk size is between 4 and 65536 bytes");
            }
            Unrecognized = false;
            this.Type = ChunkType.Pad;
        }

        public override byte[] GetBytes()
        {
            return PadChunk.GetBytes(this);
        }

        public static byte[] GetBytes(PadChunk chunk)
        {
            ByteCollection sb = new ByteCollection();
            sb.Add(chunk.Type);
            sb.Add(0); //flags
            sb.AddRange(Binary.ToBytes16(chunk._length, false)); //length
            // For example, a length of 10 leaves 6 bytes of padding, which is written as two
            // 4-byte blocks. That gives 12 bytes in total while the length field still says 10.
            int paddingSize = chunk._length - 4;
            Byte[] Padding = new Byte[4];
            for (; paddingSize > 0; paddingSize -= 4)
            {
                sb.AddRange(Padding);
            }
            return sb.ToArray();
        }

        public static PadChunk ParseBytes(Byte[] bytes, out int offsetPlus)
        {
            try
            {
                // The length field doubles as offsetPlus. A value below 4 makes the constructor
                // throw, which turns into null with offsetPlus set to 0.
                int _length = Binary.FromBytes16(bytes, 2, false);
                offsetPlus = _length;
                return new PadChunk(_length);
            }
            catch (Exception)
            {
                offsetPlus = 0;
                return null;
            }
        }
    }
}
