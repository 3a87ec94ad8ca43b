using System;
using System.Linq;
using System.Text;
using System.Runtime.InteropServices;

namespace VALMEBEX
{
	[ComVisible(true)]
	public partial class BitAssistant
	{
		public static bool IsLittleEndian()
		{
			return System.BitConverter.IsLittleEndian;
		}
		/// <summary>
		/// Keeps only the low 8 bits in an unchecked context, so 300 becomes 44.
		/// </summary>
		public static byte CastByte(int value)
		{
			return (byte)value;
		}
		public static int CastInteger(byte value)
		{
			return (int)value;
		}
		public static long CastLong(byte value)
		{
			return (long)value;
		}
		/// <summary>
		/// The byte is widened to int before the shift and cut back to 8 bits, so bits pushed past
		/// bit 7 are lost: 0x81 shifted by 1 gives 0x02.
		/// </summary>
		public static byte LeftShift(byte value, int count)
		{
			return (byte)(value << count);
		}
		public static short LeftShiftShort(short value, int count)
		{
			return (short)((ushort)value << count);
		}
		/// <summary>
		/// C# uses only the low 5 bits of count for a 32-bit shift, so a count of 32 leaves the
		/// value unchanged; the long variant uses the low 6 bits.
		/// </summary>
		public static int LeftShiftInteger(int value, int count)
		{
			return (int)((uint)value << count);
		}
		public static long LeftShiftLong(long value, int count)
		{
			return (long)((ulong)value << count);
		}
		public static byte RightShift(byte value, int count)
		{
			return (byte)(value >> count);
		}
		/// <summary>
		/// The unsigned cast makes the shift fill with zeros instead of copying the sign bit: -2 is
		/// read as 65534, and shifting it by 1 yields 32767.
		/// </summary>
		public static short RightShiftShort(short value, int count)
		{
			return (short)((ushort)value >> count);
		}
		/// <summary>
		/// Same zero-fill rule: -8 is read as 0xFFFFFFF8, and shifting it by 1 yields 2147483644.
		/// </summary>
		public static int RightShiftInteger(int value, int count)
		{
			return (int)((uint)value >> count);
		}
		public static long RightShiftLong(long value, int count)
		{
			return (long)((ulong)value >> count);
		}
		/// <summary>
		/// Two null arrays compare equal and one null array does not; the first differing byte ends
		/// the loop.
		/// </summary>
		public static bool SequencesAreEqual(byte[] array1, byte[] array2)
		{
			if (array1 == null && array2 == null)
			{
				return true;
			}
			if (array1 == null || array2 == null)
			{
				return false;
			}
			if (array1.Length != array2.Length)
			{
				return false;
			}
			for (int i = 0; i < array1.Length; i++)
			{
				if (array1[i] != array2[i])
				{
					return false;
				}
			}
			return true;
		}
		/// <summary>
		/// Compares length bytes from each offset; if either range runs past its array, the result
		/// is false rather than an exception.
		/// </summary>
		public static bool SequencesAreEqual(byte[] array1, int offset1, byte[] array2, int offset2, int length)
		{
			if (array1 == null && array2 == null)
			{
				return true;
			}
			if (array1 == null || array2 == null)
			{
				return false;
			}
			if (array1.Length < (offset1 + length) || array2.Length < (offset2 + length))
			{
				return false;
			}
			for (int i = 0; i < length; i++)
			{
				if (array1[offset1 + i] != array2[offset2 + i])
				{
					return false;
				}
			}
			return true;
		}
		/// <summary>
		/// Gives the same results as SequencesAreEqual, but the loop visits every byte and only
		/// records a mismatch, so its step count depends on the length alone and not on where the
		/// arrays differ.
		/// </summary>
		public static bool SequencesAreEqualConstantTime(byte[] array1, byte[] array2)
		{
			if (array1 == null && array2 == null)
			{
				return true;
			}
			if (array1 == null || array2 == null)
			{
				return false;
			}
			if (array1.Length != array2.Length)
			{
				return false;
			}
			bool result = true;
			for (int i = 0; i < array1.Length; i++)
			{
				if (array1[i] != array2[i])
				{
					result = false;
				}
			}
			return result;
		}
		public static bool SequencesAreEqualConstantTime(byte[] array1, int offset1, byte[] array2, int offset2, int length)
		{
			if (array1 == null && array2 == null)
			{
				return true;
			}
			if (array1 == null || array2 == null)
			{
				return false;
			}
			if (array1.Length < (offset1 + length) || array2.Length < (offset2 + length))
			{
				return false;
			}
			bool result = true;
			for (int i = 0; i < length; i++)
			{
				if (array1[offset1 + i] != array2[offset2 + i])
				{
					result = false;
				}
			}
			return result;
		}
		/// <summary>
		/// Copies from offset to the end, so an offset equal to the array length yields an empty
		/// array.
		/// </summary>
		public static byte[] SubArray(byte[] array, int offset)
		{
			return SubArray(array, offset, array.Length - offset);
		}
		public static byte[] SubArray(byte[] array, int offset, int count)
		{
			byte[] destination = new byte[count];
			Copy(array, offset, destination, 0, count);
			return destination;
		}
		public static void Reverse(byte[] array)
		{
			Array.Reverse(array);
		}
		public static void Copy(byte[] source, int sourceIndex, byte[] destination, int destinationIndex, int length)
		{
			Buffer.BlockCopy(source, sourceIndex, destination, destinationIndex, length);
		}
		public static void CopyFloats(float[] source, int sourceIndex, float[] destination, int destinationIndex, int length)
		{
			Array.Copy(source, sourceIndex, destination, destinationIndex, length);
		}
		/// <summary>
		/// A zero fill uses Array.Clear; any other value is written byte by byte from index to
		/// index + length - 1.
		/// </summary>
		public static void Set(byte[] array, int index, int length, byte value)
		{
			if (value == 0x00)
			{
				Array.Clear(array, index, length);
			}
			else
			{
				for (int i = index; i < index + length; i++)
				{
					array[i] = value;
				}
			}
		}
		public static string GetHexString(byte[] array)
		{
			return GetHexString(array, 0, array.Length);
		}
		/// <summary>
		/// Writes two lower-case hex digits per byte: {0x0A, 0xFF} gives "0aff".
		/// </summary>
		public static string GetHexString(byte[] array, int offset, int length)
		{
			var hex = new StringBuilder(length * 2);
			for (int i = offset; i < offset + length; i++)
			{
				hex.Append(array[i].ToString("x2"));
			}
			return hex.ToString();
		}
		/// <summary>
		/// An odd-length string returns an empty array instead of throwing; "0aff" gives {10, 255}.
		/// Convert.ToByte throws FormatException on characters that are not hex digits.
		/// </summary>
		public static byte[] GetHexBytes(string s)
		{
			if (s.Length % 2 == 0)
			{
				byte[] array = new byte[s.Length / 2];
				int i = 0;
				int index = 0;
				while (i < array.Length)
				{
					array[i] = Convert.ToByte(s.Substring(index, 2), 16);
					i++;
					index += 2;
				}
				return array;
			}
			return new byte[0];
		}
		public static string GetBinaryString(byte[] array)
		{
			return GetBinaryString(array, 0, array.Length);
		}
		/// <summary>
		/// Each byte is padded to eight digits, so 5 becomes "00000101".
		/// </summary>
		public static string GetBinaryString(byte[] array, int offset, int length)
		{
			var binary = new StringBuilder(length * 8);
			for (int i = offset; i < offset + length; i++)
			{
				binary.Append(Convert.ToString(array[i], 2).PadLeft(8, '0'));
			}
			return binary.ToString();
		}
		/// <summary>
		/// A string whose length is not a multiple of 8 returns an empty array.
		/// </summary>
		public static byte[] GetBinaryBytes(string s)
		{
			if (s.Length % 8 == 0)
			{
				byte[] array = new byte[s.Length / 8];
				int i = 0;
				int index = 0;
				while (i < array.Length)
				{
					array[i] = Convert.ToByte(s.Substring(index, 8), 2);
					i++;
					index += 8;
				}
				return array;
			}
			return new byte[0];
		}
		/// <summary>
		/// BitConverter gives the bytes in host order, so reversing them gives big-endian output on
		/// a little-endian host, as IsLittleEndian reports.
		/// </summary>
		public static byte[] GetFloatBytesNetwork(float value)
		{
			byte[] array = BitConverter.GetBytes(value);
			Reverse(array);
			return array;
		}
		public static byte[] GetDoubleBytesNetwork(double value)
		{
			byte[] array = BitConverter.GetBytes(value);
			Reverse(array);
			return array;
		}
		/// <summary>
		/// Passes false in the byte-order position that FileStream fills with its LittleEndian
		/// setting.
		/// </summary>
		public static byte[] GetShortBytesNetwork(short value)
		{
			return Binary.ToBytes16(value, false);
		}
		public static byte[] GetShortBytesFromIntegerNetwork(int value)
		{
			return Binary.ToBytes16(value, false);
		}
		public static byte[] GetIntegerBytesNetwork(int value)
		{
			return Binary.ToBytes32(value, false);
		}
		public static byte[] GetIntegerBytesFromLongNetwork(long value)
		{
			return Binary.ToBytes32(value, false);
		}
		public static byte[] GetLongBytesNetwork(long value)
		{
			return Binary.ToBytes64(value, false);
		}
		/// <summary>
		/// Reverses a 4-byte copy, so the caller's array stays unchanged, before BitConverter
		/// decodes it.
		/// </summary>
		public static float ToFloatNetwork(byte[] value, int startIndex)
		{
			var bytes = SubArray(value, startIndex, 4);
			Reverse(bytes);
			return BitConverter.ToSingle(bytes, 0);
		}
		public static double ToDoubleNetwork(byte[] value, int startIndex)
		{
			var bytes = SubArray(value, startIndex, 8);
			Reverse(bytes);
			return BitConverter.ToDouble(bytes, 0);
		}
		/// <summary>
		/// Narrows the int from Binary.FromBytes16 to short.
		/// </summary>
		public static short ToShortNetwork(byte[] value, int startIndex)
		{
			return (short)Binary.FromBytes16(value, startIndex, false);
		}
		public static int ToIntegerFromShortNetwork(byte[] value, int startIndex)
		{
			return Binary.FromBytes16(value, startIndex, false);
		}
		public static int ToIntegerNetwork(byte[] value, int startIndex)
		{
			return (int)Binary.FromBytes32(value, startIndex, false);
		}
		public static long ToLongFromIntegerNetwork(byte[] value, int startIndex)
		{
			return Binary.FromBytes32(value, startIndex, false);
		}
		public static long ToLongNetwork(byte[] value, int startIndex)
		{
			return Binary.FromBytes64(value, startIndex, false);
		}
	}
}
