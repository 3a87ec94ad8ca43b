namespace VALMEBEX.IceLink
{
	/// <summary>
	/// Represents a unix timestamp.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public class UnixTimestamp
	{
		/// <summary>
		/// Built with DateTimeKind.Unspecified. Ticks are compared raw, so inputs are expected to
		/// be UTC.
		/// </summary>
		private static readonly long BaseTicks = new System.DateTime(1970, 1, 1, 0, 0, 0).Ticks;
		/// <summary>
		/// The current time in the UTC timezone.
		/// </summary>
		public static long UtcNow
		{
			get
			{
				return DateTimeToUnix(System.DateTime.UtcNow);
			}
		}
		/// <summary>
		/// Converts a DateTime to a unix timestamp.
		/// </summary>
		/// <param name="dateTime">The date time.</param>
		/// <returns>The unix timestamp.</returns>
		public static long DateTimeToUnix(System.DateTime dateTime)
		{
			return TicksToUnix(dateTime.Ticks);
		}
		/// <summary>
		/// Converts a unix timestamp to a DateTime.
		/// </summary>
		/// <param name="unix">The unix timestamp.</param>
		/// <returns>The date time.</returns>
		public static System.DateTime UnixToDateTime(long unix)
		{
			return new System.DateTime(UnixToTicks(unix));
		}
		/// <summary>
		/// Converts ticks to unix timestamp.
		/// </summary>
		/// <param name="ticks">The ticks.</param>
		/// <returns>The unix timestamp.</returns>
		public static long TicksToUnix(long ticks)
		{
			// Integer division truncates toward zero, so times before 1970 with a fraction of a
			// second round up toward the epoch.
			return (ticks - BaseTicks) / Constants.TicksPerSecond;
		}
		/// <summary>
		/// Converts unix timestamp to ticks (DateTime.Ticks).
		/// </summary>
		/// <param name="unix">The unix timestamp.</param>
		/// <returns>The ticks.</returns>
		public static long UnixToTicks(long unix)
		{
			// Large values can overflow the long multiplication or exceed DateTime's range when
			// passed to UnixToDateTime.
			return BaseTicks + (unix * Constants.TicksPerSecond);
		}
		/// <summary>
		/// The current time in the UTC timezone in milliseconds.
		/// </summary>
		public static long UtcNowMillis
		{
			get
			{
				return DateTimeToUnixMillis(System.DateTime.UtcNow);
			}
		}
		/// <summary>
		/// Converts a DateTime to a unix timestamp in milliseconds.
		/// </summary>
		/// <param name="dateTime">The date time.</param>
		/// <returns>The unix timestamp in milliseconds.</returns>
		public static long DateTimeToUnixMillis(System.DateTime dateTime)
		{
			return TicksToUnixMillis(dateTime.Ticks);
		}
		/// <summary>
		/// Converts a unix timestamp in milliseconds to a DateTime.
		/// </summary>
		/// <param name="unix">The unix timestamp in milliseconds.</param>
		/// <returns>The date time.</returns>
		public static System.DateTime UnixMillisToDateTime(long unix)
		{
			return new System.DateTime(UnixMillisToTicks(unix));
		}
		/// <summary>
		/// Converts ticks to unix timestamp in milliseconds.
		/// </summary>
		/// <param name="ticks">The ticks.</param>
		/// <returns>The unix timestamp in milliseconds.</returns>
		public static long TicksToUnixMillis(long ticks)
		{
			return (ticks - BaseTicks) / Constants.TicksPerMillisecond;
		}
		/// <summary>
		/// Converts unix timestamp in milliseconds to ticks (DateTime.Ticks).
		/// </summary>
		/// <param name="unix">The unix timestamp in milliseconds.</param>
		/// <returns>The ticks.</returns>
		public static long UnixMillisToTicks(long unix)
		{
			return BaseTicks + (unix * Constants.TicksPerMillisecond);
		}
	}
}
