/*
 * Reads and writes unsigned integer fields of 1 to 23 bits, which may start anywhere inside a
 * byte, and whole single bytes, in arrays the caller supplies. The sub-byte forms and the
 * 9-to-23-bit forms all go through ReadField and WriteField. These gather the bytes a field
 * touches into one long, shift the field into place and mask it. WriteField first reads the
 * touched bytes back, so the neighbouring bits survive. The TryFromBytes forms check with
 * FieldFits that the touched bytes lie inside the array before reading, and return false with a
 * zero value instead of throwing. The methods here keep no state between calls.
 */
using System;

namespace VALMEBEX
{
	// Bit-field and single-byte members of Binary. Bit offsets count from the most significant
	// bit of the first byte; a field of N bits at bitOffset spans (bitOffset + N + 7) / 8 bytes.
	// Each output form returns the output array.
	public partial class Binary
	{
		/// <summary>
		/// For example, 9 bits at bitOffset 3 need (3 + 9 + 7) / 8 = 2 bytes, and so do 2 bits at
		/// bitOffset 7, which straddle a byte boundary.
		/// </summary>
		private static int FieldByteCount(int bitCount, int bitOffset)
		{
			return (bitOffset + bitCount + 7) / 8;
		}

		/// <summary>
		/// Builds a word from the byteCount bytes at inputIndex, each step shifting the earlier
		/// bytes up by 8. It then shifts away the bits after the field and masks off the bits
		/// before it. With littleEndian the bytes are taken last to first, so the byte at the
		/// highest index becomes the most significant and bitOffset counts from its top bit. The
		/// widest call here, 23 bits at bitOffset 7, needs 4 bytes, well inside a long. An index
		/// past the array end throws.
		/// </summary>
		private static long ReadField(byte[] input, int inputIndex, int bitCount, int bitOffset, bool littleEndian)
		{
			int byteCount = FieldByteCount(bitCount, bitOffset);
			long word = 0;
			for (int i = 0; i < byteCount; i++)
			{
				word = (word << 8) | input[inputIndex + (littleEndian ? byteCount - 1 - i : i)];
			}
			// Example: byte 0xB4 (10110100), 3 bits at bitOffset 2. byteCount is 1 and the shift
			// is 8 - 2 - 3 = 3. 0xB4 >> 3 is 10110, and masking with 111 leaves 110 = 6, the third
			// to fifth bits from the top.
			return (word >> (byteCount * 8 - bitOffset - bitCount)) & ((1L << bitCount) - 1);
		}

		/// <summary>
		/// Changes only the field's bits: the touched bytes are read back as one word, the field is
		/// cleared and filled with the low bitCount bits of value, and the word is written back in
		/// the same byte order. Higher bits of value are dropped, so 9 in a 3-bit field stores 1.
		/// The array is changed in place and returned, and it must already hold byteCount bytes at
		/// outputIndex.
		/// </summary>
		private static byte[] WriteField(long value, int bitCount, int bitOffset, bool littleEndian, byte[] output, int outputIndex)
		{
			int byteCount = FieldByteCount(bitCount, bitOffset);
			// shift is the number of bits below the field in the word. For 9 bits at bitOffset 3
			// it is 16 - 3 - 9 = 4, so mask is 0x1FF << 4 = 0x1FF0.
			int shift = byteCount * 8 - bitOffset - bitCount;
			long mask = ((1L << bitCount) - 1) << shift;
			// Reading all byteCount * 8 bits at offset 0 returns the touched bytes unmasked, in
			// the byte order the write uses, so the bits outside mask are kept.
			long word = ReadField(output, outputIndex, byteCount * 8, 0, littleEndian);
			word = (word & ~mask) | ((value << shift) & mask);
			// Each pass takes the low 8 bits of the word, going from the last position to the
			// first. In big-endian order the least significant byte lands at the highest index; in
			// little-endian order it lands at outputIndex.
			for (int i = byteCount - 1; i >= 0; i--)
			{
				output[outputIndex + (littleEndian ? byteCount - 1 - i : i)] = (byte)(word & 0xFF);
				word >>= 8;
			}
			return output;
		}

		/// <summary>
		/// Callers here always ask for at least one byte, so a null array, a negative index or too
		/// short an array all give false.
		/// </summary>
		private static bool FieldFits(byte[] input, int inputIndex, int byteCount)
		{
			return input != null && inputIndex >= 0 && inputIndex + byteCount <= input.Length;
		}

		/// <summary>
		/// True is stored as the bit value 1 at bitOffset, counted from the top of
		/// output[outputIndex]; at bitOffset 0 the mask is 0x80. The other bits of the byte keep
		/// their values.
		/// </summary>
		public static byte[] ToBytes1(bool value, int bitOffset, byte[] output, int outputIndex) { return WriteField(value ? 1 : 0, 1, bitOffset, false, output, outputIndex); }
		public static bool FromBytes1(byte[] input, int inputIndex, int bitOffset) { return ReadField(input, inputIndex, 1, bitOffset, false) == 1; }
		/// <summary>
		/// The &amp;&amp; skips FromBytes1 when the byte is out of range, so value is false and
		/// nothing is read.
		/// </summary>
		public static bool TryFromBytes1(byte[] input, int inputIndex, int bitOffset, out bool value) { bool fits = FieldFits(input, inputIndex, FieldByteCount(1, bitOffset)); value = fits && FromBytes1(input, inputIndex, bitOffset); return fits; }

		/// <summary>
		/// The cast keeps only the low 8 bits: 300 becomes 44 and -1 becomes 255.
		/// </summary>
		public static byte[] ToBytes8(int value) { return new byte[] { (byte)value }; }
		/// <summary>
		/// Writes the whole byte at outputIndex, since the field covers it fully.
		/// </summary>
		public static byte[] ToBytes8(int value, byte[] output, int outputIndex) { output[outputIndex] = (byte)value; return output; }
		public static int FromBytes8(byte[] input, int inputIndex) { return input[inputIndex]; }
		/// <summary>
		/// A failed check leaves value 0, which is also a valid byte, so only the return value
		/// tells the two cases apart.
		/// </summary>
		public static bool TryFromBytes8(byte[] input, int inputIndex, out int value) { bool fits = FieldFits(input, inputIndex, 1); value = fits ? input[inputIndex] : 0; return fits; }

		/// <summary>
		/// The 2-to-7-bit forms always use big-endian order. A field that crosses a byte boundary,
		/// such as 2 bits at bitOffset 7, takes the last bit of the first byte and the top bit of
		/// the next.
		/// </summary>
		public static byte[] ToBytes2(int value, int bitOffset, byte[] output, int outputIndex) { return WriteField(value, 2, bitOffset, false, output, outputIndex); }
		public static int FromBytes2(byte[] input, int inputIndex, int bitOffset) { return (int)ReadField(input, inputIndex, 2, bitOffset, false); }
		public static bool TryFromBytes2(byte[] input, int inputIndex, int bitOffset, out int value) { bool fits = FieldFits(input, inputIndex, FieldByteCount(2, bitOffset)); value = fits ? FromBytes2(input, inputIndex, bitOffset) : 0; return fits; }

		public static byte[] ToBytes3(int value, int bitOffset, byte[] output, int outputIndex) { return WriteField(value, 3, bitOffset, false, output, outputIndex); }
		public static int FromBytes3(byte[] input, int inputIndex, int bitOffset) { return (int)ReadField(input, inputIndex, 3, bitOffset, false); }
		public static bool TryFromBytes3(byte[] input, int inputIndex, int bitOffset, out int value) { bool fits = FieldFits(input, inputIndex, FieldByteCount(3, bitOffset)); value = fits ? FromBytes3(input, inputIndex, bitOffset) : 0; return fits; }

		public static byte[] ToBytes4(int value, int bitOffset, byte[] output, int outputIndex) { return WriteField(value, 4, bitOffset, false, output, outputIndex); }
		public static int FromBytes4(byte[] input, int inputIndex, int bitOffset) { return (int)ReadField(input, inputIndex, 4, bitOffset, false); }
		public static bool TryFromBytes4(byte[] input, int inputIndex, int bitOffset, out int value) { bool fits = FieldFits(input, inputIndex, FieldByteCount(4, bitOffset)); value = fits ? FromBytes4(input, inputIndex, bitOffset) : 0; return fits; }

		public static byte[] ToBytes5(int value, int bitOffset, byte[] output, int outputIndex) { return WriteField(value, 5, bitOffset, false, output, outputIndex); }
		public static int FromBytes5(byte[] input, int inputIndex, int bitOffset) { return (int)ReadField(input, inputIndex, 5, bitOffset, false); }
		public static bool TryFromBytes5(byte[] input, int inputIndex, int bitOffset, out int value) { bool fits = FieldFits(input, inputIndex, FieldByteCount(5, bitOffset)); value = fits ? FromBytes5(input, inputIndex, bitOffset) : 0; return fits; }

		public static byte[] ToBytes6(int value, int bitOffset, byte[] output, int outputIndex) { return WriteField(value, 6, bitOffset, false, output, outputIndex); }
		public static int FromBytes6(byte[] input, int inputIndex, int bitOffset) { return (int)ReadField(input, inputIndex, 6, bitOffset, false); }
		public static bool TryFromBytes6(byte[] input, int inputIndex, int bitOffset, out int value) { bool fits = FieldFits(input, inputIndex, FieldByteCount(6, bitOffset)); value = fits ? FromBytes6(input, inputIndex, bitOffset) : 0; return fits; }

		public static byte[] ToBytes7(int value, int bitOffset, byte[] output, int outputIndex) { return WriteField(value, 7, bitOffset, false, output, outputIndex); }
		public static int FromBytes7(byte[] input, int inputIndex, int bitOffset) { return (int)ReadField(input, inputIndex, 7, bitOffset, false); }
		public static bool TryFromBytes7(byte[] input, int inputIndex, int bitOffset, out int value) { bool fits = FieldFits(input, inputIndex, FieldByteCount(7, bitOffset)); value = fits ? FromBytes7(input, inputIndex, bitOffset) : 0; return fits; }

		/// <summary>
		/// From 9 bits up, the write forms take littleEndian, which reverses the touched bytes
		/// before bitOffset applies. For 9 bits at bitOffset 3 the two bytes swap, so bitOffset
		/// counts from the top of output[outputIndex + 1].
		/// </summary>
		public static byte[] ToBytes9(int value, int bitOffset, bool littleEndian, byte[] output, int outputIndex) { return WriteField(value, 9, bitOffset, littleEndian, output, outputIndex); }
		/// <summary>
		/// The read forms from 9 bits up pass false for littleEndian, so they read the touched
		/// bytes in big-endian order.
		/// </summary>
		public static int FromBytes9(byte[] input, int inputIndex, int bitOffset) { return (int)ReadField(input, inputIndex, 9, bitOffset, false); }
		public static bool TryFromBytes9(byte[] input, int inputIndex, int bitOffset, out int value) { bool fits = FieldFits(input, inputIndex, FieldByteCount(9, bitOffset)); value = fits ? FromBytes9(input, inputIndex, bitOffset) : 0; return fits; }

		public static byte[] ToBytes10(int value, int bitOffset, bool littleEndian, byte[] output, int outputIndex) { return WriteField(value, 10, bitOffset, littleEndian, output, outputIndex); }
		public static int FromBytes10(byte[] input, int inputIndex, int bitOffset) { return (int)ReadField(input, inputIndex, 10, bitOffset, false); }
		public static bool TryFromBytes10(byte[] input, int inputIndex, int bitOffset, out int value) { bool fits = FieldFits(input, inputIndex, FieldByteCount(10, bitOffset)); value = fits ? FromBytes10(input, inputIndex, bitOffset) : 0; return fits; }

		public static byte[] ToBytes11(int value, int bitOffset, bool littleEndian, byte[] output, int outputIndex) { return WriteField(value, 11, bitOffset, littleEndian, output, outputIndex); }
		public static int FromBytes11(byte[] input, int inputIndex, int bitOffset) { return (int)ReadField(input, inputIndex, 11, bitOffset, false); }
		public static bool TryFromBytes11(byte[] input, int inputIndex, int bitOffset, out int value) { bool fits = FieldFits(input, inputIndex, FieldByteCount(11, bitOffset)); value = fits ? FromBytes11(input, inputIndex, bitOffset) : 0; return fits; }

		public static byte[] ToBytes12(int value, int bitOffset, bool littleEndian, byte[] output, int outputIndex) { return WriteField(value, 12, bitOffset, littleEndian, output, outputIndex); }
		/// <summary>
		/// Example: bytes 0x0A 0xBC with bitOffset 4 give the word 0x0ABC and a shift of 16 - 4 -
		/// 12 = 0. The 12-bit mask 0xFFF leaves 0xABC, which is 2748.
		/// </summary>
		public static int FromBytes12(byte[] input, int inputIndex, int bitOffset) { return (int)ReadField(input, inputIndex, 12, bitOffset, false); }
		public static bool TryFromBytes12(byte[] input, int inputIndex, int bitOffset, out int value) { bool fits = FieldFits(input, inputIndex, FieldByteCount(12, bitOffset)); value = fits ? FromBytes12(input, inputIndex, bitOffset) : 0; return fits; }

		public static byte[] ToBytes13(int value, int bitOffset, bool littleEndian, byte[] output, int outputIndex) { return WriteField(value, 13, bitOffset, littleEndian, output, outputIndex); }
		public static int FromBytes13(byte[] input, int inputIndex, int bitOffset) { return (int)ReadField(input, inputIndex, 13, bitOffset, false); }
		public static bool TryFromBytes13(byte[] input, int inputIndex, int bitOffset, out int value) { bool fits = FieldFits(input, inputIndex, FieldByteCount(13, bitOffset)); value = fits ? FromBytes13(input, inputIndex, bitOffset) : 0; return fits; }

		public static byte[] ToBytes14(int value, int bitOffset, bool littleEndian, byte[] output, int outputIndex) { return WriteField(value, 14, bitOffset, littleEndian, output, outputIndex); }
		public static int FromBytes14(byte[] input, int inputIndex, int bitOffset) { return (int)ReadField(input, inputIndex, 14, bitOffset, false); }
		public static bool TryFromBytes14(byte[] input, int inputIndex, int bitOffset, out int value) { bool fits = FieldFits(input, inputIndex, FieldByteCount(14, bitOffset)); value = fits ? FromBytes14(input, inputIndex, bitOffset) : 0; return fits; }

		public static byte[] ToBytes15(int value, int bitOffset, bool littleEndian, byte[] output, int outputIndex) { return WriteField(value, 15, bitOffset, littleEndian, output, outputIndex); }
		public static int FromBytes15(byte[] input, int inputIndex, int bitOffset) { return (int)ReadField(input, inputIndex, 15, bitOffset, false); }
		public static bool TryFromBytes15(byte[] input, int inputIndex, int bitOffset, out int value) { bool fits = FieldFits(input, inputIndex, FieldByteCount(15, bitOffset)); value = fits ? FromBytes15(input, inputIndex, bitOffset) : 0; return fits; }

		/// <summary>
		/// 17 bits at bitOffset 0 need 3 bytes; 23 bits at bitOffset 2 need (2 + 23 + 7) / 8 = 4.
		/// </summary>
		public static byte[] ToBytes17(int value, int bitOffset, bool littleEndian, byte[] output, int outputIndex) { return WriteField(value, 17, bitOffset, littleEndian, output, outputIndex); }
		public static int FromBytes17(byte[] input, int inputIndex, int bitOffset) { return (int)ReadField(input, inputIndex, 17, bitOffset, false); }
		public static bool TryFromBytes17(byte[] input, int inputIndex, int bitOffset, out int value) { bool fits = FieldFits(input, inputIndex, FieldByteCount(17, bitOffset)); value = fits ? FromBytes17(input, inputIndex, bitOffset) : 0; return fits; }

		public static byte[] ToBytes18(int value, int bitOffset, bool littleEndian, byte[] output, int outputIndex) { return WriteField(value, 18, bitOffset, littleEndian, output, outputIndex); }
		public static int FromBytes18(byte[] input, int inputIndex, int bitOffset) { return (int)ReadField(input, inputIndex, 18, bitOffset, false); }
		public static bool TryFromBytes18(byte[] input, int inputIndex, int bitOffset, out int value) { bool fits = FieldFits(input, inputIndex, FieldByteCount(18, bitOffset)); value = fits ? FromBytes18(input, inputIndex, bitOffset) : 0; return fits; }

		public static byte[] ToBytes19(int value, int bitOffset, bool littleEndian, byte[] output, int outputIndex) { return WriteField(value, 19, bitOffset, littleEndian, output, outputIndex); }
		public static int FromBytes19(byte[] input, int inputIndex, int bitOffset) { return (int)ReadField(input, inputIndex, 19, bitOffset, false); }
		public static bool TryFromBytes19(byte[] input, int inputIndex, int bitOffset, out int value) { bool fits = FieldFits(input, inputIndex, FieldByteCount(19, bitOffset)); value = fits ? FromBytes19(input, inputIndex, bitOffset) : 0; return fits; }

		public static byte[] ToBytes20(int value, int bitOffset, bool littleEndian, byte[] output, int outputIndex) { return WriteField(value, 20, bitOffset, littleEndian, output, outputIndex); }
		public static int FromBytes20(byte[] input, int inputIndex, int bitOffset) { return (int)ReadField(input, inputIndex, 20, bitOffset, false); }
		public static bool TryFromBytes20(byte[] input, int inputIndex, int bitOffset, out int value) { bool fits = FieldFits(input, inputIndex, FieldByteCount(20, bitOffset)); value = fits ? FromBytes20(input, inputIndex, bitOffset) : 0; return fits; }

		public static byte[] ToBytes21(int value, int bitOffset, bool littleEndian, byte[] output, int outputIndex) { return WriteField(value, 21, bitOffset, littleEndian, output, outputIndex); }
		public static int FromBytes21(byte[] input, int inputIndex, int bitOffset) { return (int)ReadField(input, inputIndex, 21, bitOffset, false); }
		public static bool TryFromBytes21(byte[] input, int inputIndex, int bitOffset, out int value) { bool fits = FieldFits(input, inputIndex, FieldByteCount(21, bitOffset)); value = fits ? FromBytes21(input, inputIndex, bitOffset) : 0; return fits; }

		public static byte[] ToBytes22(int value, int bitOffset, bool littleEndian, byte[] output, int outputIndex) { return WriteField(value, 22, bitOffset, littleEndian, output, outputIndex); }
		public static int FromBytes22(byte[] input, int inputIndex, int bitOffset) { return (int)ReadField(input, inputIndex, 22, bitOffset, false); }
		public static bool TryFromBytes22(byte[] input, int inputIndex, int bitOffset, out int value) { bool fits = FieldFits(input, inputIndex, FieldByteCount(22, bitOffset)); value = fits ? FromBytes22(input, inputIndex, bitOffset) : 0; return fits; }

		public static byte[] ToBytes23(int value, int bitOffset, bool littleEndian, byte[] output, int outputIndex) { return WriteField(value, 23, bitOffset, littleEndian, output, outputIndex); }
		public static int FromBytes23(byte[] input, int inputIndex, int bitOffset) { return (int)ReadField(input, inputIndex, 23, bitOffset, false); }
		public static bool TryFromBytes23(byte[] input, int inputIndex, int bitOffset, out int value) { bool fits = FieldFits(input, inputIndex, FieldByteCount(23, bitOffset)); value = fits ? FromBytes23(input, inputIndex, bitOffset) : 0; return fits; }

		/// <summary>
		/// The whole-byte Try forms check a fixed count, from 2 bytes for 16 bits up to 8 bytes for
		/// 64 bits, before calling the FromBytes form of the same width. On failure value is 0.
		/// </summary>
		public static bool TryFromBytes16(byte[] input, int inputIndex, bool littleEndian, out int value) { bool fits = FieldFits(input, inputIndex, 2); value = fits ? FromBytes16(input, inputIndex, littleEndian) : 0; return fits; }
		public static bool TryFromBytes24(byte[] input, int inputIndex, bool littleEndian, out int value) { bool fits = FieldFits(input, inputIndex, 3); value = fits ? FromBytes24(input, inputIndex, littleEndian) : 0; return fits; }
		/// <summary>
		/// From 32 bits up, value is a long, which holds every unsigned 32-bit value; an int does
		/// not.
		/// </summary>
		public static bool TryFromBytes32(byte[] input, int inputIndex, bool littleEndian, out long value) { bool fits = FieldFits(input, inputIndex, 4); value = fits ? FromBytes32(input, inputIndex, littleEndian) : 0; return fits; }
		public static bool TryFromBytes40(byte[] input, int inputIndex, bool littleEndian, out long value) { bool fits = FieldFits(input, inputIndex, 5); value = fits ? FromBytes40(input, inputIndex, littleEndian) : 0; return fits; }
		public static bool TryFromBytes48(byte[] input, int inputIndex, bool littleEndian, out long value) { bool fits = FieldFits(input, inputIndex, 6); value = fits ? FromBytes48(input, inputIndex, littleEndian) : 0; return fits; }
		public static bool TryFromBytes56(byte[] input, int inputIndex, bool littleEndian, out long value) { bool fits = FieldFits(input, inputIndex, 7); value = fits ? FromBytes56(input, inputIndex, littleEndian) : 0; return fits; }
		/// <summary>
		/// inputIndex + 8 is compared with input.Length, so Length - 8 is the last index that
		/// passes.
		/// </summary>
		public static bool TryFromBytes64(byte[] input, int inputIndex, bool littleEndian, out long value) { bool fits = FieldFits(input, inputIndex, 8); value = fits ? FromBytes64(input, inputIndex, littleEndian) : 0; return fits; }
	}
}
