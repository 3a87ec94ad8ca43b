/*
 * Reads and writes a Matroska Block body: the track number as an EBML variable-length integer, a
 * 16-bit timecode, one flag byte, then the frame data.
 */
using System;
using System.Linq;
using System.Runtime.InteropServices;
using VALMEBEX.IceLink;

namespace VALMEBEX.IceLink.Matroska
{
	[ComVisible(true)]
	public class Block : Element
	{
		public static byte[] EbmlId { get { return new byte[] { 161 }; } }
		public override byte[] Id { get { return EbmlId; } }

		public Block()
		{
		}

		public Block(byte[] bytes)
			: this()
		{
			var offset = 0;
			// ReadVariableInteger returns the offset past the track number through its out
			// parameter, which reuses offset.
			TrackNumber = ReadVariableInteger(bytes, offset, out offset);
			Timecode = Binary.FromBytes16(bytes, offset, false);
			offset += 2;
			Flags = (byte)Binary.FromBytes8(bytes, offset);
			offset++;

			// A block that ends right after the flag byte leaves Data null.
			if (offset < bytes.Length)
			{
				Data = BitAssistant.SubArray(bytes, offset);
			}
		}

		public long TrackNumber { get; set; }

		public int Timecode { get; set; }

		public byte Flags { get; set; }

		public byte[] Data { get; set; }

		protected override byte[] GetInnerBytes()
		{
			// Bits 0x06 are checked against the three lacing values, so any laced block returns
			// null; only NoLacing blocks are serialized.
			if ((Flags & 0x06) == BlockFlags.EbmlLacing ||
				(Flags & 0x06) == BlockFlags.FixedSizeLacing ||
				(Flags & 0x06) == BlockFlags.XiphLacing)
			{
				return null;
			}

			var outputStream = new ByteOutputStream();

			WriteVariableInteger(TrackNumber, outputStream);
			outputStream.WriteBuffer(Binary.ToBytes16(Timecode, false));
			outputStream.WriteBuffer(Binary.ToBytes8(Flags));
			if (Data != null)
			{
				outputStream.WriteBuffer(Data);
			}

			return outputStream.ToArray();
		}
	}
}
