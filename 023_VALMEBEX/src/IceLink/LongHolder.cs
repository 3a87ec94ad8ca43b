/*
 * Wraps a long in a mutable object so that one value can be shared and updated by reference.
 */
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    [ComVisible(true)]
    public class LongHolder
    {
        public long Value { get; set; }

        public LongHolder()
        {

        }

        public LongHolder(long value)
        {
            Value = value;
        }
    }
}
