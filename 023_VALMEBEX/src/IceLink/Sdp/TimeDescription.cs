using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Text;

namespace VALMEBEX.IceLink.Sdp
{
    /// <summary>
    /// Represents a time description.
    /// </summary>
    [ComVisible(true)]
    public class TimeDescription
    {
        /// <summary>
        /// Gets the timing.
        /// </summary>
        public Timing Timing
        {
            get;
            private set;
        }

        /// <summary>
        /// Gets a collection of repeat times.
        /// </summary>
        public RepeatTime[] RepeatTimes
        {
            get
            {
                return _RepeatTimes.ToArray();
            }
        }
        private List<RepeatTime> _RepeatTimes = new List<RepeatTime>();

        /// <summary>
        /// Creates a new time description.
        /// </summary>
        /// <param name="timing">The timing.</param>
        public TimeDescription(Timing timing)
        {
            // A timing is required because ToString always writes the "t=" line first.
            if (timing == null)
            {
                throw new Exception("timing cannot be null.");
            }
            Timing = timing;
        }

        /// <summary>
        /// Adds a repeat time to the collection.
        /// </summary>
        /// <param name="repeatTime">The repeat time to add.</param>
        public void AddRepeatTime(RepeatTime repeatTime)
        {
            _RepeatTimes.Add(repeatTime);
        }

        /// <summary>
        /// Removes a repeat time from the collection.
        /// </summary>
        /// <param name="repeatTime">The repeat time to remove.</param>
        /// <returns>A value indicating whether the operation succeeded.</returns>
        public bool RemoveRepeatTime(RepeatTime repeatTime)
        {
            return _RepeatTimes.Remove(repeatTime);
        }

        /// <summary>
        /// Gets the time description as a string.
        /// </summary>
        /// <returns>The time description.</returns>
        public override string ToString()
        {
            StringBuilder builder = new StringBuilder();
            // The "t=" line comes first, followed by each "r=" line, each ending in CRLF.
            builder.Append(Timing.ToString() + "\r\n");
            foreach (RepeatTime repeatTime in RepeatTimes)
            {
                builder.Append(repeatTime.ToString() + "\r\n");
            }
            return builder.ToString();
        }

        /// <summary>
        /// Parses an time description.
        /// </summary>
        /// <param name="s">The string.</param>
        /// <returns>The time description.</returns>
        public static TimeDescription Parse(string s)
        {
            // A first line that is not "t=" yields null rather than throwing.
            string[] lines = Utility.SplitAndClean(s);
            if (lines[0][0] != 't')
            {
                return null;
            }
            TimeDescription timeDescription = new TimeDescription(VALMEBEX.IceLink.Sdp.Timing.Parse(lines[0]));
            for (int i = 1; i < lines.Length; i++)
            {
                string line = lines[i];
                // Lines other than "r=" are ignored silently.
                if (line[0] == 'r')
                {
                    timeDescription.AddRepeatTime(RepeatTime.Parse(line));
                }
            }
            return timeDescription;
        }
    }
}
