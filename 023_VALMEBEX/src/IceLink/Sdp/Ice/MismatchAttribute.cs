using System;
using System.Linq;

namespace VALMEBEX.IceLink.Sdp.Ice
{
    /// <summary>
    /// A class for parsing and encoding ICE mismatch attributes (a=ice-mismatch of draft-ietf-mmusic-ice).
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class MismatchAttribute : Attribute
    {
        /// <summary>
        /// Create an ICE mismatch attribute.
        /// </summary> 
        public MismatchAttribute()
        {
            // The attribute has no value: parsing ignores the text, and writing returns null.
            AttributeType = AttributeType.IceMismatchAttribute;
            MultiplexingCategory = AttributeCategory.Normal;
        }

        /// <summary>
        /// Parse from attribute value.
        /// </summary>
        /// <param name="value">The attribute value.</param>
        /// <returns></returns>
        public static new MismatchAttribute FromAttributeValue(string value)
        {
            return new MismatchAttribute();
        }

        /// <summary>
        /// Get attribute value.
        /// </summary>
        /// <returns></returns>
        protected override string GetAttributeValue()
        {
            return null;
        }
    }
}
