using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// A holder for a float value.
    /// </summary>
    [System.Runtime.InteropServices.ComVisibleAttribute(true)]
    public class FloatHolder
    {
        /// <summary>
        /// The Value.
        /// </summary>
        public float Value { get; set; }

        /// <summary>
        /// Constructs a new float.
        /// </summary>
        public FloatHolder()
        {
        }
        
        /// <summary>
        /// Constructs a new float.
        /// </summary>
        /// <param name="value">The value.</param>
        public FloatHolder(float value)
        {
            // The class wraps the float in a reference type so it can be shared and changed by
            // whoever holds the reference.
            Value = value;
        }
    }
}
