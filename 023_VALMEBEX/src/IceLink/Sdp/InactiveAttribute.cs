using VALMEBEX;
using VALMEBEX.IceLink.Sdp;

namespace VALMEBEX.IceLink.Sdp {
    /// <summary>
    /// Inactive attribute
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class InactiveAttribute : DirectionAttribute {

        /// <summary>
        /// Initializes a new instance of the <see cref="InactiveAttribute"/> class.
        /// </summary>
        public InactiveAttribute()
        : base() {
            // Uses the shared direction attribute type, not a type of its own.
            AttributeType = VALMEBEX.IceLink.Sdp.AttributeType.DirectionAttribute;
            MultiplexingCategory = AttributeCategory.Normal;
        }

        /// <summary>
        /// Gets the stream direction for the attribute.
        /// </summary>
        public override StreamDirection StreamDirection {
            get {
                return StreamDirection.Inactive;
            }
        }

        /// <summary>
        /// Gets an inactive attribute from the attribute value.
        /// </summary>
        /// <param name="value">The attribute value.</param>
        public static InactiveAttribute FromAttributeValue(string value) {
            // The value is ignored; the attribute carries no value.
            return new InactiveAttribute();
        }

        /// <summary>
        /// Gets the attribute value.
        /// </summary>
        protected override string GetAttributeValue() {
            // Null means there is no value part to write.
            return null;
        }
    }
}
