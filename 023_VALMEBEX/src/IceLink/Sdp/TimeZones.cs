using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Text;

namespace VALMEBEX.IceLink.Sdp
{
    /// <summary>
    /// Represents a collection of SDP time zones.
    /// </summary>
    [ComVisible(true)]
    public class TimeZones
    {
        /// <summary>
        /// Gets the entries of this SDP time zone collection.
        /// </summary>
        public TimeZone[] Entries
        {
            get
            {
                return _Entries.ToArray();
            }
        }
        private List<TimeZone> _Entries = new List<TimeZone>();

        /// <summary>
        /// Create a new SDP time zone collection.
        /// </summary>
        public TimeZones()
        {
        }

        /// <summary>
        /// Creates a new SDP time zone collection containing the specified entries.
        /// </summary>
        /// <param name="entries">The entries.</param>
        public TimeZones(TimeZone[] entries)
            : this()
        {
            // A null entries array throws here.
            _Entries.AddRange(entries);
        }

        /// <summary>
        /// Gets the string representation of this SDP time zone collection.
        /// </summary>
        /// <returns>The string representation of this SDP time zone collection.</returns>
        public override string ToString()
        {
            StringBuilder builder = new StringBuilder();
            builder.Append("z=");
            // Each entry is followed by a space, so the line ends with a trailing space, or is
            // just "z=" when empty.
            foreach (TimeZone entry in Entries)
            {
                builder.Append(entry.ToString());
                builder.Append(" ");
            }
            return builder.ToString();
        }

        /// <summary>
        /// Parses an SDP time zone collection.
        /// </summary>
        /// <param name="s">The string.</param>
        /// <returns>The parsed SDP time zone collection.</returns>
        public static TimeZones Parse(string s)
        {
            // The "z=" prefix is removed; tokens then come in pairs.
            s = s.Substring(2);
            string[] tokens = s.Split(' ');
            int tokenCount = tokens.Length;
            // Integer division drops a lone last token from the count, but the loop still reads
            // past it and throws.
            TimeZone[] timeZones = new TimeZone[tokenCount / 2];
            for (int i = 0, j = 0; i < tokenCount; i += 2, j++)
            {
                // Each pair is joined back into "time offset" for TimeZone.Parse.
                timeZones[j] = TimeZone.Parse(tokens[i] + " " + tokens[i + 1]);
            }
            return new TimeZones(timeZones);
        }
    }
}
