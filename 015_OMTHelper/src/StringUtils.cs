/*
 * Keeps only the letters and digits of a string, in order, so the result can be used inside a file
 * name.
 */
using System;
using System.Text;

namespace OMTHelper
{
    class StringUtils
    {
        public static string Sanitize(string s)
        {
            StringBuilder builder = new StringBuilder();
            foreach (char c in s)
            {
                if (Char.IsLetterOrDigit(c))
                    builder.Append(c);
            }
            return builder.ToString();
        }
    }
}
