using System;

namespace VALMEBEX
{
	// Floating-point members of BitAssistant: IEEE 754 values in a chosen byte order.
	public partial class BitAssistant
	{
		public static byte[] ConvertSingleToBytes(float value, bool littleEndian)
		{
			return OrderBytes(BitConverter.GetBytes(value), littleEndian);
		}

		public static float ConvertBytesToSingle(byte[] input, int inputIndex, bool littleEndian)
		{
			return BitConverter.ToSingle(ReadBytes(input, inputIndex, 4, littleEndian), 0);
		}

		public static byte[] ConvertDoubleToBytes(double value, bool littleEndian)
		{
			return OrderBytes(BitConverter.GetBytes(value), littleEndian);
		}

		public static double ConvertBytesToDouble(byte[] input, int inputIndex, bool littleEndian)
		{
			return BitConverter.ToDouble(ReadBytes(input, inputIndex, 8, littleEndian), 0);
		}

		// BitConverter works in the machine's byte order; this turns it into the wanted one.
		private static byte[] OrderBytes(byte[] bytes, bool littleEndian)
		{
			if (BitConverter.IsLittleEndian != littleEndian)
			{
				Array.Reverse(bytes);
			}
			return bytes;
		}

		private static byte[] ReadBytes(byte[] input, int inputIndex, int count, bool littleEndian)
		{
			var bytes = new byte[count];
			Array.Copy(input, inputIndex, bytes, 0, count);
			return OrderBytes(bytes, littleEndian);
		}
	}
}
