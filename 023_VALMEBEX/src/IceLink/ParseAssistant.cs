using System;

namespace VALMEBEX.IceLink
{

	/// <summary>
	/// Helps with various parsing operations.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public class ParseAssistant
	{

		/// <summary>
		/// Parses the specified byte value.
		/// </summary>
		/// <param name="s">The byte value to parse.</param>
		public static byte ParseByteValue(string s)
		{
			// Null and empty input both throw a plain Exception before the framework parser runs.
			if (String.IsNullOrEmpty(s))
			{
				throw new Exception("String is empty.");
			}

			// NumberStyles.Any accepts whitespace, signs, thousands separators, decimals,
			// exponents and currency symbols, read with invariant-culture rules; values out of
			// range throw.
			return Byte.Parse(s, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture);
		}

		/// <summary>
		/// Parses the specified short value.
		/// </summary>
		/// <param name="s">The short value to parse.</param>
		public static short ParseShortValue(string s)
		{
			if (String.IsNullOrEmpty(s))
			{
				throw new Exception("String is empty.");
			}

			return Int16.Parse(s, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture);
		}

		/// <summary>
		/// Parses the specified integer value.
		/// </summary>
		/// <param name="s">The integer value to parse.</param>
		public static int ParseIntegerValue(string s)
		{
			if (String.IsNullOrEmpty(s))
			{
				throw new Exception("String is empty.");
			}

			// A fractional value such as "1.5" is still out of range for an integer type and
			// throws.
			return Int32.Parse(s, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture);
		}

		/// <summary>
		/// Parses the specified long value.
		/// </summary>
		/// <param name="s">The long value to parse.</param>
		public static long ParseLongValue(string s)
		{
			if (String.IsNullOrEmpty(s))
			{
				throw new Exception("String is empty.");
			}

			return Int64.Parse(s, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture);
		}

		/// <summary>
		/// Parses the specified float value.
		/// </summary>
		/// <param name="s">The float value to parse.</param>
		public static float ParseFloatValue(string s)
		{
			if (String.IsNullOrEmpty(s))
			{
				throw new Exception("String is empty.");
			}

			return Single.Parse(s, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture);
		}

		/// <summary>
		/// Parses the specified double value.
		/// </summary>
		/// <param name="s">The double value to parse.</param>
		public static double ParseDoubleValue(string s)
		{
			if (String.IsNullOrEmpty(s))
			{
				throw new Exception("String is empty.");
			}

			return Double.Parse(s, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture);
		}

		/// <summary>
		/// Parses the specified decimal value.
		/// </summary>
		/// <param name="s">The decimal value to parse.</param>
		public static decimal ParseDecimalValue(string s)
		{
			if (String.IsNullOrEmpty(s))
			{
				throw new Exception("String is empty.");
			}

			return Decimal.Parse(s, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture);
		}

		/// <summary>
		/// Parses the specified boolean value.
		/// </summary>
		/// <param name="s">The boolean value to parse.</param>
		public static bool ParseBooleanValue(string s)
		{
			if (String.IsNullOrEmpty(s))
			{
				throw new Exception("String is empty.");
			}

			// Boolean.Parse accepts only "True" or "False", ignoring case and surrounding
			// whitespace; it does not take the number styles used above.
			return Boolean.Parse(s);
		}

		public static System.Guid ParseGuidValue(string s)
		{
			if (String.IsNullOrEmpty(s))
			{
				throw new Exception("String is empty.");
			}

			// The Guid constructor throws on input it cannot read, so any malformed text fails
			// here.
			return new Guid(s);
		}

		/// <summary>
		/// Attempts to parse the specified byte value.
		/// </summary>
		/// <param name="s">The byte value to parse.</param>
		/// <param name="byteResult">The resulting byte.</param>
		public static bool TryParseByteValue(string s, out byte byteResult)
		{
			// Null or empty gives false with a zero result and does not throw.
			if (String.IsNullOrEmpty(s))
			{
				byteResult = 0;
				return false;
			}

			// Unlike the Parse methods, malformed or out-of-range input gives false and does not
			// throw.
			return Byte.TryParse(s, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, out byteResult);
		}

		/// <summary>
		/// Attempts to parse the specified short value.
		/// </summary>
		/// <param name="s">The short value to parse.</param>
		/// <param name="shortResult">The resulting short.</param>
		public static bool TryParseShortValue(string s, out short shortResult)
		{
			if (String.IsNullOrEmpty(s))
			{
				shortResult = 0;
				return false;
			}

			return Int16.TryParse(s, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, out shortResult);
		}

		/// <summary>
		/// Attempts to parse the specified integer value.
		/// </summary>
		/// <param name="s">The integer value to parse.</param>
		/// <param name="intResult">The resulting integer.</param>
		public static bool TryParseIntegerValue(string s, out int intResult)
		{
			if (String.IsNullOrEmpty(s))
			{
				intResult = 0;
				return false;
			}

			return Int32.TryParse(s, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, out intResult);
		}

		/// <summary>
		/// Attempts to parse the specified long value.
		/// </summary>
		/// <param name="s">The long value to parse.</param>
		/// <param name="longResult">The resulting long.</param>
		public static bool TryParseLongValue(string s, out long longResult)
		{
			if (String.IsNullOrEmpty(s))
			{
				longResult = 0;
				return false;
			}

			return Int64.TryParse(s, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, out longResult);
		}

		/// <summary>
		/// Attempts to parse the specified float value.
		/// </summary>
		/// <param name="s">The float value to parse.</param>
		/// <param name="floatResult">The resulting float.</param>
		public static bool TryParseFloatValue(string s, out float floatResult)
		{
			if (String.IsNullOrEmpty(s))
			{
				floatResult = 0;
				return false;
			}

			return Single.TryParse(s, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, out floatResult);
		}

		/// <summary>
		/// Attempts to parse the specified double value.
		/// </summary>
		/// <param name="s">The double value to parse.</param>
		/// <param name="doubleResult">The resulting double.</param>
		public static bool TryParseDoubleValue(string s, out double doubleResult)
		{
			if (String.IsNullOrEmpty(s))
			{
				doubleResult = 0;
				return false;
			}

			return Double.TryParse(s, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, out doubleResult);
		}

		/// <summary>
		/// Attempts to parse the specified decimal value.
		/// </summary>
		/// <param name="s">The decimal value to parse.</param>
		/// <param name="decimalResult">The resulting decimal.</param>
		public static bool TryParseDecimalValue(string s, out decimal decimalResult)
		{
			if (String.IsNullOrEmpty(s))
			{
				decimalResult = 0;
				return false;
			}

			return Decimal.TryParse(s, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, out decimalResult);
		}

		/// <summary>
		/// Attempts to parse the specified boolean value.
		/// </summary>
		/// <param name="s">The boolean value to parse.</param>
		/// <param name="boolResult">The resulting boolean.</param>
		public static bool TryParseBooleanValue(string s, out bool boolResult)
		{
			if (String.IsNullOrEmpty(s))
			{
				boolResult = false;
				return false;
			}

			return Boolean.TryParse(s, out boolResult);
		}

		/// <summary>
		/// Guid.TryParse is not used here; the constructor is tried inside a catch, so every parse
		/// failure gives false with Guid.Empty.
		/// </summary>
		public static bool TryParseGuidValue(string s, out Guid guidResult)
		{
			// Null or empty input skips the attempt and falls through to the failure result.
			if (!String.IsNullOrEmpty(s))
			{
				try
				{
					guidResult = new Guid(s);
					return true;
				}
				catch (Exception) { }
			}

			guidResult = Guid.Empty;
			return false;
		}

	}

}
