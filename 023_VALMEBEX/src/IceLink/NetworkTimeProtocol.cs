using System;

namespace VALMEBEX.IceLink
{

	/// <summary>
	/// Allows for conversion between NTP timestamps and DateTimes.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public class NetworkTimeProtocol
	{

		/// <summary>
		/// The number of ticks at which NTP time starts.
		/// </summary>
		private long _BaseTicks;

		/// <summary>
		/// Gets the current UTC time as an NTP time.
		/// </summary>
		public long UtcNow
		{
			get
			{
				return DateTimeToNtp(DateTime.UtcNow);
			}
		}

		/// <summary>
		/// Converts the specified date time to NTP seconds.
		/// </summary>
		/// <param name="dateTime">The System.DateTime to convert.</param>
		/// <returns>The given System.DateTime's NTP seconds.</returns>
		public double DateTimeToNtpSeconds(System.DateTime dateTime)
		{
			return TicksToNtpSeconds(dateTime.Ticks);
		}

		/// <summary>
		/// Converts the specified NTP seconds to a date time.
		/// </summary>
		/// <param name="ntpSeconds">The NTP seconds to convert.</param>
		/// <returns>The given NTP seconds as a date time.</returns>
		public System.DateTime NtpSecondsToDateTime(double ntpSeconds)
		{
			return new DateTime(NtpSecondsToTicks(ntpSeconds));
		}

		/// <summary>
		/// Converts the specified ticks to NTP seconds.
		/// </summary>
		/// <param name="ticks">The ticks to convert.</param>
		/// <returns>The given ticks as NTP seconds.</returns>
		public double TicksToNtpSeconds(long ticks)
		{
			// Subtracts the base before converting, so ticks earlier than the base give negative
			// seconds rather than an error.
			return new TimeSpan(ticks - _BaseTicks).TotalSeconds;
		}

		/// <summary>
		/// Converts the specified NTP seconds to ticks.
		/// </summary>
		/// <param name="ntpSeconds">The NTP seconds to convert.</param>
		/// <returns>The given NTP seconds as ticks.</returns>
		public long NtpSecondsToTicks(double ntpSeconds)
		{
			// The fractional part of ntpSeconds below one tick is dropped by the cast to long,
			// which truncates toward zero.
			return _BaseTicks + (long)(ntpSeconds * Constants.TicksPerSecond);
		}

		/// <summary>
		/// Converts the specified date time to an NTP time.
		/// </summary>
		/// <param name="dateTime">The System.DateTime to convert.</param>
		/// <returns>The given System.DateTime's NTP time.</returns>
		public long DateTimeToNtp(System.DateTime dateTime)
		{
			return TicksToNtp(dateTime.Ticks);
		}

		/// <summary>
		/// Converts the specified NTP time to a date time.
		/// </summary>
		/// <param name="ntp">The NTP time to convert.</param>
		/// <returns>The given NTP time as a date time.</returns>
		public System.DateTime NtpToDateTime(long ntp)
		{
			return new DateTime(NtpToTicks(ntp));
		}

		/// <summary>
		/// Converts the specified ticks to an NTP time.
		/// </summary>
		/// <param name="ticks">The ticks to convert.</param>
		/// <returns>The given ticks as an NTP time.</returns>
		public long TicksToNtp(long ticks)
		{
			// Splits the offset from the base into whole seconds and the remaining ticks, which
			// become a 32-bit fraction of a second.
			var deltaTicks = ticks - _BaseTicks;
			var seconds = deltaTicks / Constants.TicksPerSecond;
			var fraction = TicksToFraction(deltaTicks % Constants.TicksPerSecond);

			var ntp = new byte[8];
			// Seconds go in the high four bytes and the fraction in the low four, big-endian, so
			// the packed long reads as seconds.fraction in 32.32 fixed point.
			Binary.ToBytes32(seconds, false, ntp, 0);
			// Rounding the fraction can reach 4294967296 when the leftover ticks are close to a
			// whole second; whether that carries into the seconds depends on Binary.ToBytes32.
			Binary.ToBytes32((long)MathAssistant.Round(fraction), false, ntp, 4);
			return Binary.FromBytes64(ntp, 0, false);
		}

		/// <summary>
		/// Converts the specified NTP time to ticks.
		/// </summary>
		/// <param name="ntp">The NTP time to convert.</param>
		/// <returns>The given NTP time as ticks.</returns>
		public long NtpToTicks(long ntp)
		{
			var ntpBytes = Binary.ToBytes64(ntp, false);
			// The seconds are read back as the high 32 bits and the fraction as the low 32 bits,
			// matching the layout TicksToNtp writes.
			long seconds = Binary.FromBytes32(ntpBytes, 0, false);
			var fraction = FractionToTicks(Binary.FromBytes32(ntpBytes, 4, false));
			// Rounds once, after adding the whole-second ticks and the fractional ticks, so the
			// fraction's rounding error is not counted twice.
			return (long)MathAssistant.Round(_BaseTicks + (seconds * Constants.TicksPerSecond) + fraction);
		}

		/// <summary>
		/// Converts the specified date time to a compact NTP time.
		/// </summary>
		/// <param name="dateTime">The System.DateTime to convert.</param>
		/// <returns>The given System.DateTime's compact NTP time.</returns>
		public long DateTimeToCompactNtp(System.DateTime dateTime)
		{
			return TicksToCompactNtp(dateTime.Ticks);
		}

		/// <summary>
		/// Converts the specified compact NTP time to a date time.
		/// </summary>
		/// <param name="ntp">The compact NTP time to convert.</param>
		/// <returns>The given compact NTP time as a date time.</returns>
		public System.DateTime CompactNtpToDateTime(long ntp)
		{
			return new DateTime(CompactNtpToTicks(ntp));
		}

		/// <summary>
		/// Converts the specified ticks to a compact NTP time.
		/// </summary>
		/// <param name="ticks">The ticks to convert.</param>
		/// <returns>The given ticks as a compact NTP time.</returns>
		public long TicksToCompactNtp(long ticks)
		{
			var deltaTicks = ticks - _BaseTicks;
			var seconds = deltaTicks / Constants.TicksPerSecond;
			var fraction = TicksToFraction(deltaTicks % Constants.TicksPerSecond);

			// Compact form keeps the low 16 bits of the seconds and the high 16 bits of the 32-bit
			// fraction, giving 16.16 fixed point in 4 bytes.
			var ntp = new byte[4];
			// Seconds wrap every 65536 (about 18.2 hours), so the compact value only has meaning
			// relative to a nearby time.
			Binary.ToBytes16((int)(seconds % 65536), false, ntp, 0);
			// Dividing by 65536 keeps the top 16 bits of the fraction; for example, half a second
			// is 2147483648 / 65536 = 32768.
			Binary.ToBytes16((int)MathAssistant.Round(fraction / 65536d), false, ntp, 2);
			return Binary.FromBytes32(ntp, 0, false);
		}

		/// <summary>
		/// Converts the specified compact NTP time to ticks.
		/// </summary>
		/// <param name="ntp">The compact NTP time to convert.</param>
		/// <returns>The given compact NTP time as ticks.</returns>
		public long CompactNtpToTicks(long ntp)
		{
			var ntpBytes = Binary.ToBytes32(ntp, false);
			long seconds = Binary.FromBytes16(ntpBytes, 0, false);
			// Multiplying by 65536 restores the 16-bit fraction to 32-bit scale before it is
			// turned into ticks; the seconds come back without the bits lost to wrapping.
			var fraction = FractionToTicks(Binary.FromBytes16(ntpBytes, 2, false) * 65536L);
			return (long)MathAssistant.Round(_BaseTicks + (seconds * Constants.TicksPerSecond) + fraction);
		}

		private static NetworkTimeProtocol _Absolute = new NetworkTimeProtocol();
		/// <summary>
		/// Absolute NTP (starting in 1900).
		/// </summary>
		public static NetworkTimeProtocol Absolute
		{
			get
			{
				return _Absolute;
			}
		}

		/// <summary>
		/// A base of zero measures NTP time from DateTime ticks zero rather than from 1900.
		/// </summary>
		private static NetworkTimeProtocol _Relative = new NetworkTimeProtocol(0);
		/// <summary>
		/// Relative NTP (starting in 0001).
		/// </summary>
		public static NetworkTimeProtocol Relative
		{
			get
			{
				return _Relative;
			}
		}

		/// <summary>
		/// Constructs an instance with a base time of 1 Jan 1900 00:00:00.
		/// </summary>
		public NetworkTimeProtocol() :
			this(599266080000000000)
		{

		}

		/// <summary>
		/// Constructs an instance with the specified base ticks.
		/// </summary>
		/// <param name="baseTicks">The number of ticks at which NTP time starts.
		/// By default, this value is 599266080000000000</param>
		public NetworkTimeProtocol(long baseTicks)
		{
			// Negative bases are rejected; zero is allowed and is what Relative uses.
			if (baseTicks < 0L)
			{
				throw new Exception("Network time protocol cannot be initialized with base ticks less than zero.");
			}

			_BaseTicks = baseTicks;
		}

		private static double FractionToTicks(long fraction)
		{
			// Divides by 2^32, the number of fraction units in one second; 2147483648 becomes half
			// of TicksPerSecond.
			return ((double)fraction * (double)Constants.TicksPerSecond) / 4294967296d;
		}

		private static double TicksToFraction(long ticks)
		{
			// Multiplies before dividing so that small tick counts keep their precision in the
			// double.
			return (ticks * 4294967296d) / Constants.TicksPerSecond;
		}

	}

}
