using System;
using System.Runtime.InteropServices;
using System.Text;

namespace VALMEBEX.IceLink.Sdp
{
    /// <summary>
    /// Represents a time zone.
    /// </summary>
    [ComVisible(true)]
    public class TimeZone
    {
         /// <summary>
        /// Gets the adjustment time.
        /// </summary>
        public double AdjustmentTime { get; private set; }

        /// <summary>
        /// Gets the offset.
        /// </summary>
        public TimeSpan Offset { get; private set; }

        /// <summary>
        /// Creates a new time zone.
        /// </summary>
        /// <param name="adjustmentTime">The adjustment time.</param>
        /// <param name="offset">The offset.</param>
        public TimeZone(double adjustmentTime, TimeSpan offset)
        {
            AdjustmentTime = adjustmentTime;
            Offset = offset;
        }

        /// <summary>
        /// Gets the time zone as a string.
        /// </summary>
        /// <returns>The time zone.</returns>
        public override string ToString()
        {
            StringBuilder builder = new StringBuilder();
            // The adjustment time uses the current culture's double formatting, so the decimal
            // separator depends on culture.
            builder.Append(AdjustmentTime.ToString());
            builder.Append(" ");
            // The offset is truncated to whole seconds.
            builder.Append(((int)Offset.TotalSeconds).ToString());
            return builder.ToString();
        }

        /// <summary>
        /// Parses a time zone.
        /// </summary>
        /// <param name="s">The string.</param>
        /// <returns>The time zone.</returns>
        public static TimeZone Parse(string s)
        {
            // Exactly two tokens are expected: adjustment time, then offset in seconds.
            string[] tokens = s.Split(' ');
            return new TimeZone(
                ParseAssistant.ParseDoubleValue(tokens[0]),
                new TimeSpan(0, 0, ParseAssistant.ParseIntegerValue(tokens[1]))
            );
        }
    }
}
