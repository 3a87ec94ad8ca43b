using System;
using System.Collections.Generic;

namespace VALMEBEX.IceLink.Sdp
{
	/// <summary>
	/// Miscellaneous helper methods.
	/// </summary>
	internal class Utility
	{
		/// <summary>
		/// Splits a string with "\n" sequences and removes excess whitespace from each line.
		/// </summary>
		/// <param name="s">The string to split and clean.</param>
		/// <returns>An array of cleaned lines.</returns>
		public static string[] SplitAndClean(string s)
		{
			// Only '\n' is a separator; any '\r' left from "\r\n" endings is removed by the Trim
			// below.
			var lines = new List<String>(s.Split(new char[] { '\n' }));
			for (int lineInd = 0; lineInd < lines.Count; lineInd++)
			{
				lines[lineInd] = lines[lineInd].Trim();
				if (String.IsNullOrEmpty(lines[lineInd]))
				{
					lines.RemoveAt(lineInd);
					// After RemoveAt the next line shifts into this index, so stepping back by one
					// makes sure it is checked too.
					--lineInd; //don't skip the next line
				}
			}
			return lines.ToArray();
		}
	}
}
