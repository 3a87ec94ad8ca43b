using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Sdp
{
    /// <summary>
    /// Represents a send-receive attribute ("a=sendrecv").
    /// </summary>
    [ComVisible(true)]
    public class SendReceiveAttribute : DirectionAttribute
    {
        /// <summary>
        /// Creates a new send-receive attribute.
        /// </summary>
        public SendReceiveAttribute()
        {
            // This shares the direction attribute type with the other direction attributes.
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
                // The direction is fixed by the class.
                return StreamDirection.SendReceive;
            }
        }

        /// <summary>
        /// Creates a send-receive attribute from
        /// a value extracted from an "a=sendrecv:" line.
        /// </summary>
        /// <param name="value">The value.</param>
        /// <returns>The send-receive attribute.</returns>
        public static SendReceiveAttribute FromAttributeValue(string value)
        {
            // Any value after "sendrecv" is ignored.
            return new SendReceiveAttribute();
        }

        /// <summary>
        /// Gets the attribute value.
        /// </summary>
        /// <returns>The attribute value.</returns>
        protected override string GetAttributeValue()
        {
            // A null value means the attribute is written as a bare flag.
            return null;
        }
    }
}
