using System;

namespace VALMEBEX.IceLink.Sctp {
	/// <summary>
	/// One gap ack block of an SCTP SACK: start and end offsets, each sent as a 16-bit big-endian
	/// value.
	/// </summary>
	internal class SCTPGapAckBlock {
		//properties
		public int GapAckBlockStart { get; set; }
		public int GapAckBlockEnd { get; set; }

		public SCTPGapAckBlock(int start, int end) {
			GapAckBlockStart = start;
			GapAckBlockEnd = end;
		}

		/// <summary>
		/// Returns the byte representation of the SCTPGapAckBlock.
		/// </summary>
		public byte[] GetBytes() {
			return SCTPGapAckBlock.GetBytes(this);
		}

		/// <summary>
		/// Returns the byte representation of the gap ack block.
		/// </summary>
		public static byte[] GetBytes(SCTPGapAckBlock chunk) {
			ByteCollection bytes = new ByteCollection();
			bytes.AddRange(Binary.ToBytes16(chunk.GapAckBlockStart, false));
			bytes.AddRange(Binary.ToBytes16(chunk.GapAckBlockEnd, false));

			return bytes.ToArray();
		}

		//parse from stream
		public static SCTPGapAckBlock ParseBytes(byte[] value, int startIndex, out int offsetPlus) {
			try {
				//get buffer between start index and end, and shift to 0
				byte[] buffer = new byte[value.Length - startIndex];
				BitAssistant.Copy(value, startIndex, buffer, 0, buffer.Length);

				//convert bytes
				int start = Binary.FromBytes16(buffer, 0, false);
				int end = Binary.FromBytes16(buffer, 2, false);

				offsetPlus = 4;
				return new SCTPGapAckBlock(start, end);
			}
			catch (Exception) {
				offsetPlus = 0;
				return null;
			}
		}
	}
}
