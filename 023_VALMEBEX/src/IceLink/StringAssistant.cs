using System;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// String assistant methods.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class StringAssistant
    {
        /// <summary>
        /// Returns true if the specified string is null or only contains white space.
        /// </summary>
        /// <param name="s">The string.</param>
        /// <returns>Whether or not the string is null or only contains white space.</returns>
        public static bool IsNullOrWhiteSpace(string s)
        {
            // Trim removes white space, so a string of only spaces or tabs counts as empty.
            return s == null || String.IsNullOrEmpty(s.Trim());
        }

        /// <summary>
        /// Takes an array and returns a subarray starting at offset.
        /// </summary>
        /// <param name="array">The existing array.</param>
        /// <param name="offset">The offset.</param>
        /// <returns>The subarray.</returns>
        public static string[] SubArray(string[] array, int offset)
        {
            // The count runs to the end of the array, so an offset equal to the length gives an
            // empty array.
            return SubArray(array, offset, array.Length - offset);
        }

        /// <summary>
        /// Takes an array and returns a subarray starting at offset with a certain number of elements..
        /// </summary>
        /// <param name="array">The existing array.</param>
        /// <param name="offset">The offset.</param>
        /// <param name="count">The number of elements.</param>
        /// <returns>The subarray.</returns>
        public static string[] SubArray(string[] array, int offset, int count)
        {
            // A negative count throws when the array is created. An offset plus count beyond the
            // source throws from the index.
            string[] subArray = new String[count];
            for (int i = 0; i < count; i++)
            {
                subArray[i] = array[(offset + i)];
            }
            return subArray;
        }
    }
}
