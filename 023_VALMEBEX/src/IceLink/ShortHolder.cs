namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Represents a managed short.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class ShortHolder
    {
        /// <summary>
        /// The value.
        /// </summary>
        public short Value { get; set; }

        /// <summary>
        /// Initializes a new short holder.
        /// </summary>
        public ShortHolder()
        {
        }

        /// <summary>
        /// Initializes a new short holder.
        /// </summary>
        /// <param name="value">The value.</param>
        public ShortHolder(short value)
        {
            // Stores a short in a reference type so that the callee's change is visible to the
            // caller.
            Value = value;
        }
    }
}
