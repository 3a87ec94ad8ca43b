/*
 * Formats a DateTime as UTC text with millisecond precision and parses such text back into a UTC
 * DateTime, both with the invariant culture.
 */
using System;
using System.Globalization;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// Converts between DateTime and ISO 8601 UTC text, e.g. "2019-10-01T12:30:45.123Z".
	/// </summary>
	public static class Iso8601Timestamp
	{
		private const string Format = "yyyy-MM-dd'T'HH:mm:ss.fff'Z'";

		public static string DateTimeToIso8601(DateTime dateTime)
		{
			// Anything finer than a millisecond is dropped by the fff field.
			return dateTime.ToUniversalTime().ToString(Format, CultureInfo.InvariantCulture);
		}

		public static DateTime Iso8601ToDateTime(string iso8601)
		{
			// Text without a zone is taken as UTC, and the result is converted to UTC.
			return DateTime.Parse(iso8601, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal);
		}
	}
}
