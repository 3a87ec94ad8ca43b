using System;
using System.Security.Cryptography;
using System.Text;

namespace VALMEBEX.IceLink
{

	/// <summary>
	/// Provides random number services and tools.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public class Randomizer
	{

		private static string RandomCharset = "abcdefghijklmnopqrstuvwxyz0123456789";
		private RandomNumberGenerator Generator = RandomNumberGenerator.Create();

		/// <summary>
		/// Returns a non-negative random integer.
		/// </summary>
		public int Next()
		{
			return Next(0, Int32.MaxValue);
		}

		/// <summary>
		/// Returns a non-negative random integer that is less than the specified maximum.
		/// </summary>
		public int Next(int maxValue)
		{
			if (maxValue < 0)
			{
				throw new ArgumentOutOfRangeException("maxValue");
			}
			return Next(0, maxValue);
		}

		/// <summary>
		/// Returns a random integer x such that minValue &lt;= x &lt; maxValue.
		/// </summary>
		public int Next(int minValue, int maxValue)
		{
			if (minValue > maxValue)
			{
				throw new ArgumentOutOfRangeException("minValue");
			}

			// Computed in long so that maxValue - minValue cannot overflow, for example from
			// Int32.MinValue to Int32.MaxValue.
			long range = (long)maxValue - minValue;
			// An empty or one-value range needs no randomness; equal bounds return minValue.
			if (range <= 1)
			{
				return minValue;
			}

			// Values at or above the largest multiple of range are redrawn so that the modulo does
			// not favour low results. For example, with range 3 the limit is 4294967295.
			ulong limit = 4294967296UL - (4294967296UL % (ulong)range);
			ulong value;
			do
			{
				value = NextUInt32();
			}
			while (value >= limit);

			return (int)(minValue + (long)(value % (ulong)range));
		}

		/// <summary>
		/// Buffer includes random bytes.
		/// </summary>
		public void NextBytes(byte[] buffer)
		{
			Generator.GetBytes(buffer);
		}

		/// <summary>
		/// Returns a random floating-point number that is greater than or equal to 0.0, and less than 1.0.
		/// </summary>
		public double NextDouble()
		{
			var bytes = new byte[8];
			Generator.GetBytes(bytes);
			// Keeps the top 53 bits and scales them by 2^-53, giving doubles evenly spaced in [0,
			// 1).
			return (BitConverter.ToUInt64(bytes, 0) >> 11) * (1.0 / (1UL << 53));
		}

		private uint NextUInt32()
		{
			var bytes = new byte[4];
			Generator.GetBytes(bytes);
			return BitConverter.ToUInt32(bytes, 0);
		}

		/// <summary>
		/// Returns a random string of the specified size using the English alphabet and digits.
		/// </summary>
		public string RandomString(int size)
		{
			StringBuilder builder = new StringBuilder();
			for (int i = 0; i < size; i++)
			{
				// Each character is chosen uniformly from the 36 letters and digits; a size of 0
				// or less gives an empty string.
				builder.Append(RandomCharset[Next(RandomCharset.Length)]);
			}
			return builder.ToString();
		}

	}

}
