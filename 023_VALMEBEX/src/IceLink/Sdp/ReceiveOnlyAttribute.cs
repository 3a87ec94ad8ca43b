using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Sdp
{
    /// <summary>
    /// Represents a receive-only attribute ("a=recvonly").
    /// </summary>
    [ComVisible(true)]
    public class ReceiveOnlyAttribute : DirectionAttribute
    {
        /// <summary>
        /// Gets the stream direction.
        /// </summary>
        public override StreamDirection StreamDirection
        {
            get
            {
                // The direction is fixed by the type; the attribute carries no value.
                return StreamDirection.ReceiveOnly;
            }
        }

        /// <summary>
        /// Creates a new receive-only attribute.
        /// </summary>
        public ReceiveOnlyAttribute()
        {
            // All direction attributes share one attribute type, so they replace one another by
            // type.
            AttributeType = AttributeType.DirectionAttribute;
            MultiplexingCategory = AttributeCategory.Normal;
        }

        /// <summary>
        /// Creates a receive-only attribute from
        /// a value extracted from an "a=recvonly:" line.
        /// </summary>
        /// <param name="value">The value.</param>
        /// <returns>The receive-only attribute.</returns>
        public static ReceiveOnlyAttribute FromAttributeValue(string value)
        {
            // Any value after "recvonly" is ignored.
            return new ReceiveOnlyAttribute();
        }

        /// <summary>
        /// Gets the attribute value.
        /// </summary>
        /// <returns>The attribute value.</returns>
        protected override string GetAttributeValue()
        {
            // A null value means the line is written without a value.
            return null;
        }
    }
}
