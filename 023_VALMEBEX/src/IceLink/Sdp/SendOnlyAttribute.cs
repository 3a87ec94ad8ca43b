using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Sdp
{
    /// <summary>
    /// Represents a send-only attribute ("a=sendonly").
    /// </summary>
    [ComVisible(true)]
    public class SendOnlyAttribute : DirectionAttribute
    {
        /// <summary>
        /// Creates a new send-only attribute.
        /// </summary>
        public SendOnlyAttribute()
        {
            // This shares the direction attribute type with recvonly and sendrecv.
            AttributeType = AttributeType.DirectionAttribute;
            MultiplexingCategory = AttributeCategory.Normal;
        }

        /// <summary>
        /// Gets the stream direction.
        /// </summary>
        public override StreamDirection StreamDirection
        {
            get
            {
                // The direction is implied by the type; no value is stored.
                return StreamDirection.SendOnly;
            }
        }

        /// <summary>
        /// Creates a send-only attribute from
        /// a value extracted from an "a=sendonly:" line.
        /// </summary>
        /// <param name="value">The value.</param>
        /// <returns>The send-only attribute.</returns>
        public static SendOnlyAttribute FromAttributeValue(string value)
        {
            // Any value after "sendonly" is ignored.
            return new SendOnlyAttribute();
        }

        /// <summary>
        /// Gets the attribute value.
        /// </summary>
        /// <returns>The attribute value.</returns>
        protected override string GetAttributeValue()
        {
            // A null value means no ":" or value is written.
            return null;
        }
    }
}
