using System;
using System.Text;
using System.Runtime.InteropServices;
using System.ServiceModel.Web;

namespace VALMEBEX.IceLink.Sdp
{
	/// <summary>
	/// An SDP session description timing.
	/// </summary>
	[ComVisible(true)]
	public class Timing
	{
		/// <summary>
		/// Gets or sets the start time.
		/// </summary>
		public double StartTime
		{
			get;
			set;
		}

		/// <summary>
		/// Gets or sets the stop time.
		/// </summary>
		public double StopTime
		{
			get;
			set;
		}

		/// <summary>
		/// Creates a new session description timing with default values.
		/// </summary>
		public Timing()
		{
			// Zero is the default for both times, and ToString writes it as a literal "0".
			StartTime = 0;
			StopTime = 0;
		}

		/// <summary>
		/// Creates a new session description timing.
		/// </summary>
		/// <param name="startTime">The start time.</param>
		/// <param name="stopTime">The stop time.</param>
		public Timing(double startTime, double stopTime)
		{
			StartTime = startTime;
			StopTime = stopTime;
		}

		/// <summary>
		/// Renders the timing as SDP.
		/// </summary>
		/// <returns>The SDP representation of the timing.</returns>
		public override string ToString()
		{
			StringBuilder builder = new StringBuilder();
			builder.Append("t=");
			// Zero is written as "0" directly, and any other value goes through double.ToString
			// with the current culture, so a fractional time can render with a comma in some
			// locales.
			if (StartTime != 0)
			{
				builder.Append(StartTime.ToString());
			}
			else
			{
				builder.Append("0");
			}
			builder.Append(" ");
			if (StopTime != 0)
			{
				builder.Append(StopTime.ToString());
			}
			else
			{
				builder.Append("0");
			}
			return builder.ToString();
		}

		/// <summary>
		/// Parses an SDP line.
		/// </summary>
		/// <param name="s">The SDP line.</param>
		/// <returns>The SDP timing.</returns>
		public static Timing Parse(string s)
		{
			// The "t=" prefix is dropped without checking. At least two space-separated tokens
			// must follow, or values[1] throws an index exception.
			s = s.Substring(2); //strip t= from the string
			var values = s.Split(' ');
			double startTime = 0;
			// A literal "0" skips the parse, while other text such as "00" is still handed to
			// ParseDoubleValue.
			if (values[0] != "0")
			{
				startTime = ParseAssistant.ParseDoubleValue(values[0]);
			}
			double stopTime = 0;
			if (values[1] != "0")
			{
				stopTime = ParseAssistant.ParseDoubleValue(values[1]);
			}

			var att = new Timing();
			att.StartTime = startTime;
			att.StopTime = stopTime;
			return att;
		}
	}
}
