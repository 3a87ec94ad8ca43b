using System;
using System.Text;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.ServiceModel.Web;

namespace VALMEBEX.IceLink.Sdp
{
	/// <summary>
	/// An SDP session description time zone.
	/// </summary>
	[ComVisible(true)]
	public class TimeZones
	{
		/// <summary>
		/// Gets the the values.
		/// </summary>
		public TimeZone[] Values
		{
			get
			{
				// A copy is returned each call, so changing the returned array never changes this
				// collection.
				return _Values.ToArray();
			}
		}
		private List<TimeZone> _Values = new List<TimeZone>();

		/// <summary>
		/// Creates a new session description time zone.
		/// </summary>
		/// <param name="values">The time zones.</param>
		public TimeZones(TimeZone[] values)
		{
			if (values == null)
			{
				// A null array is rejected here, but null entries inside it are kept as given.
				throw new Exception("timeZones cannot be null.");
			}
			_Values.AddRange(values);
		}

		/// <summary>
		/// Adds a new time zone.
		/// </summary>
		/// <param name="value">The time zone.</param>
		public void AddTimeZone(TimeZone value)
		{
			_Values.Add(value);
		}

		/// <summary>
		/// Removes a time zone.
		/// </summary>
		/// <param name="value">The time zone.</param>
		public bool RemoveTimeZone(TimeZone value)
		{
			return _Values.Remove(value);
		}

		/// <summary>
		/// Renders the time zone as SDP.
		/// </summary>
		/// <returns>The SDP representation of the time zone.</returns>
		public override string ToString()
		{
			StringBuilder builder = new StringBuilder();
			builder.Append("z=");
			bool first = true;
			foreach (var value in Values)
			{
				if (!first)
				{
					builder.Append(" ");
				}
				first = false;
				builder.Append(value.ToString());
			}
			// A space is written only between values, so one zone
			// renders as "z=" followed directly by that zone's text.
			return builder.ToString().Trim();
		}

		/// <summary>
		/// Parses an SDP line.
		/// </summary>
		/// <param name="s">The SDP line.</param>
		/// <returns>The SDP time zones.</returns>
		public static TimeZones Parse(string s)
		{
			// The caller must pass the whole line with its "z=" prefix; the first two characters
			// are dropped without checking them.
			s = s.Substring(2); //strip z= from the string
			var values = s.Split(' ');

			// Tokens are taken in pairs, and the first pair always becomes one zone, so a line
			// with nothing after "z=" still yields one zone parsed from the empty text.
			var times = new TimeZones(new TimeZone[]
			{
				TimeZone.Parse(string.Join(" ", StringAssistant.SubArray(values, 0, 2)))
			});

			// For an odd count of tokens the last pair is short, and what happens then depends on
			// how SubArray treats a range that runs past the end.
			for (int ind = 2; ind < values.Length; ind += 2)
			{
				times.AddTimeZone(TimeZone.Parse(string.Join(" ", StringAssistant.SubArray(values, ind, 2))));
			}

			return times;
		}
	}
}
