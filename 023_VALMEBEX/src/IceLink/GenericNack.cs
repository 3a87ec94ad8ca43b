/*
 * Reads and writes one Generic NACK entry in place in a DataBuffer: a 16-bit packet ID at offset 0
 * and a 16-bit loss bitmask at offset 2. Sixteen private properties each map one bit of the
 * bitmask to a position from 1 to 16. GetLostPacketIdPlus and SetLostPacketIdPlus pick one of
 * those properties by position, so callers can test or mark single losses without bit arithmetic.
 */
using System;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Generic NACK. Defined in RFC 4585 6.2.1.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class GenericNack
    {
        /// <summary>
        /// Size of one entry: two bytes of packet ID plus two bytes of bitmask. Both constructors
        /// make sure the buffer is at least this long.
        /// </summary>
        public static int FixedPayloadLength { get { return 4; } }

        /// <summary>
        /// Holds the same buffer object passed to the constructor, so every property write changes
        /// that caller's buffer directly.
        /// </summary>
        public DataBuffer DataBuffer { get; private set; }

        public int PacketId
        {
            get { return DataBuffer.Read16(0); }
            set { DataBuffer.Write16(value, 0); }
        }

        /// <summary>
        /// Covers bytes 2-3, the same bits that the sixteen LostPacketIdPlus properties read and
        /// write one at a time.
        /// </summary>
        public int BitmaskOfLostPackets
        {
            get { return DataBuffer.Read16(2); }
            set { DataBuffer.Write16(value, 2); }
        }

		/// <summary>
		/// Positions 1-8 live in byte 3 and positions 9-16 in byte 2. Within each byte the bit
		/// index falls from 7 to 0 as the position rises, e.g. position 10 is byte 2, bit 6.
		/// </summary>
		private bool LostPacketIdPlus1 { get { return DataBuffer.Read1(3, 7); } set { DataBuffer.Write1(value, 3, 7); } }
		private bool LostPacketIdPlus2 { get { return DataBuffer.Read1(3, 6); } set { DataBuffer.Write1(value, 3, 6); } }
		private bool LostPacketIdPlus3 { get { return DataBuffer.Read1(3, 5); } set { DataBuffer.Write1(value, 3, 5); } }
		private bool LostPacketIdPlus4 { get { return DataBuffer.Read1(3, 4); } set { DataBuffer.Write1(value, 3, 4); } }
		private bool LostPacketIdPlus5 { get { return DataBuffer.Read1(3, 3); } set { DataBuffer.Write1(value, 3, 3); } }
		private bool LostPacketIdPlus6 { get { return DataBuffer.Read1(3, 2); } set { DataBuffer.Write1(value, 3, 2); } }
		private bool LostPacketIdPlus7 { get { return DataBuffer.Read1(3, 1); } set { DataBuffer.Write1(value, 3, 1); } }
		private bool LostPacketIdPlus8 { get { return DataBuffer.Read1(3, 0); } set { DataBuffer.Write1(value, 3, 0); } }

		private bool LostPacketIdPlus9 { get { return DataBuffer.Read1(2, 7); } set { DataBuffer.Write1(value, 2, 7); } }
		private bool LostPacketIdPlus10 { get { return DataBuffer.Read1(2, 6); } set { DataBuffer.Write1(value, 2, 6); } }
		private bool LostPacketIdPlus11 { get { return DataBuffer.Read1(2, 5); } set { DataBuffer.Write1(value, 2, 5); } }
		private bool LostPacketIdPlus12 { get { return DataBuffer.Read1(2, 4); } set { DataBuffer.Write1(value, 2, 4); } }
		private bool LostPacketIdPlus13 { get { return DataBuffer.Read1(2, 3); } set { DataBuffer.Write1(value, 2, 3); } }
		private bool LostPacketIdPlus14 { get { return DataBuffer.Read1(2, 2); } set { DataBuffer.Write1(value, 2, 2); } }
		private bool LostPacketIdPlus15 { get { return DataBuffer.Read1(2, 1); } set { DataBuffer.Write1(value, 2, 1); } }
		private bool LostPacketIdPlus16 { get { return DataBuffer.Read1(2, 0); } set { DataBuffer.Write1(value, 2, 0); } }

		/// <summary>
		/// Count of positions accepted by the get and set methods below.
		/// </summary>
		public int LostPacketIdPlusLength { get { return 16; } }

		/// <summary>
		/// A position outside 1-16, including 0, throws rather than wrapping.
		/// </summary>
		public bool GetLostPacketIdPlus(int value)
		{
			switch (value)
            {
                case 1: return LostPacketIdPlus1;
                case 2: return LostPacketIdPlus2;
                case 3: return LostPacketIdPlus3;
                case 4: return LostPacketIdPlus4;
                case 5: return LostPacketIdPlus5;
                case 6: return LostPacketIdPlus6;
                case 7: return LostPacketIdPlus7;
                case 8: return LostPacketIdPlus8;
                case 9: return LostPacketIdPlus9;
                case 10: return LostPacketIdPlus10;
                case 11: return LostPacketIdPlus11;
                case 12: return LostPacketIdPlus12;
                case 13: return LostPacketIdPlus13;
                case 14: return LostPacketIdPlus14;
                case 15: return LostPacketIdPlus15;
                case 16: return LostPacketIdPlus16;
                default: throw new Exception("Value must be in the range 1-16.");
            }
		}

		/// <summary>
		/// Changes only the bit for the given position and leaves PacketId and the other bits as
		/// they were, e.g. SetLostPacketIdPlus(3, true) writes byte 3, bit 5.
		/// </summary>
		public void SetLostPacketIdPlus(int value, bool lost)
		{
			switch (value)
			{
				case 1: LostPacketIdPlus1 = lost; return;
				case 2: LostPacketIdPlus2 = lost; return;
				case 3: LostPacketIdPlus3 = lost; return;
				case 4: LostPacketIdPlus4 = lost; return;
				case 5: LostPacketIdPlus5 = lost; return;
				case 6: LostPacketIdPlus6 = lost; return;
				case 7: LostPacketIdPlus7 = lost; return;
				case 8: LostPacketIdPlus8 = lost; return;
				case 9: LostPacketIdPlus9 = lost; return;
				case 10: LostPacketIdPlus10 = lost; return;
				case 11: LostPacketIdPlus11 = lost; return;
				case 12: LostPacketIdPlus12 = lost; return;
				case 13: LostPacketIdPlus13 = lost; return;
				case 14: LostPacketIdPlus14 = lost; return;
				case 15: LostPacketIdPlus15 = lost; return;
				case 16: LostPacketIdPlus16 = lost; return;
				default: throw new Exception("Value must be in the range 1-16.");
			}
		}

        /// <summary>
        /// Starts from a newly allocated four-byte buffer.
        /// </summary>
        public GenericNack()
            : this(DataBuffer.Allocate(FixedPayloadLength))
        {
        }

        public GenericNack(DataBuffer buffer)
        {
            // A shorter buffer is grown rather than rejected, so every offset up to byte 3 stays
            // in range. A longer buffer is kept unchanged.
            if (buffer.Length < FixedPayloadLength) { buffer.Resize(FixedPayloadLength); }
            DataBuffer = buffer;
        }
    }
}
