using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Text;

namespace VALMEBEX.IceLink.Sdp
{
    /// <summary>
    /// Represents a repeat time.
    /// </summary>
    [ComVisible(true)]
    public class RepeatTime
    {
        /// <summary>
        /// Gets the repeat interval.
        /// </summary>
        public TimeSpan RepeatInterval { get; private set; }

        /// <summary>
        /// Gets the active duration.
        /// </summary>
        public TimeSpan ActiveDuration { get; private set; }

        /// <summary>
        /// Gets a collection of offsets.
        /// </summary>
        public TimeSpan[] Offsets
        {
            get
            {
                return _Offsets.ToArray();
            }
        }
        private List<TimeSpan> _Offsets = new List<TimeSpan>();

        /// <summary>
        /// Creates a new repeat time.
        /// </summary>
        /// <param name="repeatInterval">The repeat interval.</param>
        /// <param name="activeDuration">The active duration.</param>
        public RepeatTime(TimeSpan repeatInterval, TimeSpan activeDuration)
            : this(repeatInterval, activeDuration, null)
        {
        }

        /// <summary>
        /// Creates a new repeat time.
        /// </summary>
        /// <param name="repeatInterval">The repeat interval.</param>
        /// <param name="activeDuration">The active duration.</param>
        /// <param name="offsets">The offsets.</param>
        public RepeatTime(TimeSpan repeatInterval, TimeSpan activeDuration, TimeSpan[] offsets)
        {
            RepeatInterval = repeatInterval;
            ActiveDuration = activeDuration;
            if (offsets != null)
            {
                _Offsets.AddRange(offsets);
            }
        }

        /// <summary>
        /// Adds an offset to the collection.
        /// </summary>
        /// <param name="offset">The offset.</param>
        public void AddOffset(TimeSpan offset)
        {
            _Offsets.Add(offset);
        }

        /// <summary>
        /// Removes an offset from the collection.
        /// </summary>
        /// <param name="offset">The offset.</param>
        /// <returns>A value indicating whether the operation succeeded.</returns>
        public bool RemoveOffset(TimeSpan offset)
        {
            return _Offsets.Remove(offset);
        }

        /// <summary>
        /// Gets the repeat time as a string.
        /// </summary>
        /// <returns>The repeat time.</returns>
        public override string ToString()
        {
            StringBuilder builder = new StringBuilder();
            builder.Append("r=");
            // The cast to int truncates fractional seconds. For example, 90.7 s is written as
            // "90".
            builder.Append(((int)RepeatInterval.TotalSeconds).ToString());
            builder.Append(" ");
            builder.Append(((int)ActiveDuration.TotalSeconds).ToString());
            // Offsets are written in the order they were added.
            foreach (TimeSpan offset in Offsets)
            {
                builder.Append(" ");
                builder.Append(((int)offset.TotalSeconds).ToString());
            }
            return builder.ToString();
        }

        /// <summary>
        /// Parses a repeat time.
        /// </summary>
        /// <param name="s">The string.</param>
        /// <returns>The repeat time.</returns>
        public static RepeatTime Parse(string s)
        {
            // The "r=" prefix is removed. Tokens must be plain seconds; at least two are required,
            // or this throws.
            s = s.Substring(2);
            string[] tokens = s.Split(' ');
            // Each token is read as whole seconds. For example, "604800" is seven days.
            TimeSpan repeatInterval = new TimeSpan(0, 0, ParseAssistant.ParseIntegerValue(tokens[0]));
            TimeSpan activeDuration = new TimeSpan(0, 0, ParseAssistant.ParseIntegerValue(tokens[1]));
            RepeatTime repeatTime = new RepeatTime(repeatInterval, activeDuration);
            for (int i = 2; i < tokens.Length; i++)
            {
                repeatTime.AddOffset(new TimeSpan(0, 0, ParseAssistant.ParseIntegerValue(tokens[i])));
            }
            return repeatTime;
        }
    }
}
