using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Sdp
{
    /// <summary>
    /// Represents a bundle-only attribute.
    /// </summary>
    [ComVisible(true)]
    public class BundleOnlyAttribute : Attribute
    {
        /// <summary>
        /// Creates a new BundleOnly attribute.
        /// </summary>
        public BundleOnlyAttribute()
        {
            // Flag attribute: the same instance type is produced whatever value is supplied.
            this.AttributeType = VALMEBEX.IceLink.Sdp.AttributeType.BundleOnlyAttribute;
            this.MultiplexingCategory = AttributeCategory.Normal;
        }

        /// <summary>
        /// Creates a BundleOnly attribute using the specified value.
        /// </summary>
        /// <param name="value"></param>
        /// <returns></returns>
        public static BundleOnlyAttribute FromAttributeValue(string value)
        {
            // Any value after a colon is discarded, so writing the attribute back always gives
            // "a=bundle-only".
            return new BundleOnlyAttribute();
        }

        protected override string GetAttributeValue()
        {
            // Null makes ToString write only "a=bundle-only", with no colon.
            return null;
        }
    }
}
