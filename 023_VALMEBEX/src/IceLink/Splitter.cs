/*
 * Splits a string on each non-overlapping occurrence of a delimiter, matching delimiter characters
 * one at a time in a single scan. On a mismatch it resumes from the character after the partial
 * match began. Every piece between delimiters is returned, including empty ones.
 */
using System;
using System.Linq;
using System.Collections.Generic;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Represents a splitter.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class Splitter
    {
        /// <summary>
        /// Splits a string by a delimiter.
        /// </summary>
        /// <param name="str">The string to split.</param>
        /// <param name="delimiter">The delimiter.</param>
        /// <returns>The split string.</returns>
        public static string[] Split(string str, string delimiter)
        {
            if (str == null)
            {
                throw new Exception("str cannot be null.");
            }
            if (delimiter == null)
            {
                throw new Exception("delimiter cannot be null.");
            }

            int delimiterLength = delimiter.Length;
            if (delimiterLength == 0)
            {
                // An empty delimiter could never match, so the whole string comes back as one
                // element.
                return new String[] { str };
            }

            int start = 0;
            int index = 0;
            List<string> stringList = new List<string>();
            for (int i = 0; i < str.Length; i++)
            {
                char ch = str[i];
                char delimiterCh = delimiter[index];
                if (ch == delimiterCh)
                {
                    if (index == delimiterLength - 1)
                    {
                        // i - index is where the delimiter starts. For "a,,b" split on ",,", at
                        // i=2 this adds "a" and start becomes 3.
                        stringList.Add(str.Substring(start, (i - index) - start));
                        start = i + 1;
                        index = 0;
                    }
                    else
                    {
                        index++;
                    }
                }
                else
                {
                    // Together with the loop's i++, this restarts matching one character after the
                    // failed partial match began.
                    i -= index;
                    index = 0;
                }
            }

            // Adds the text after the last delimiter, so a trailing delimiter yields a final empty
            // string and a string with no delimiter comes back whole.
            stringList.Add(str.Substring(start));
            return stringList.ToArray();
        }
    }
}
