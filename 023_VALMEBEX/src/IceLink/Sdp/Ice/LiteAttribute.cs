using System;
using System.Linq;

namespace VALMEBEX.IceLink.Sdp.Ice
{
    /// <summary>
    /// A class for parsing and encoding ICE lite attributes (a=ice-lite of draft-ietf-mmusic-ice).
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class LiteAttribute : Attribute
    {
        /// <summary>
        /// Create an ICE lite attribute.
        /// </summary> 
        public LiteAttribute()
        {
            // The attribute has no value: parsing ignores the text and writing returns null.
            AttributeType = AttributeType.IceLiteAttribute;
            MultiplexingCategory = AttributeCategory.Normal;
        }

        /// <summary>
        /// Parse from attribute value.
        /// </summary>
        /// <param name="value">The attribute value.</param>
        /// <returns></returns>
        public static new LiteAttribute FromAttributeValue(string value)
        {
            return new LiteAttribute();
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
