using System;
using System.Linq;

namespace VALMEBEX.IceLink.Sdp.Rtcp
{
    /// <summary>
    /// A class for parsing and encoding RTCP mux attributes (a=rtcp-mux of RFC 5761).
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class MuxAttribute : VALMEBEX.IceLink.Sdp.Attribute
    {
        /// <summary>
        /// Create an RTCP mux attribute.
        /// </summary> 
        public MuxAttribute()
        {
            AttributeType = AttributeType.RtcpMuxAttribute;
            // The attribute is a flag with no value; parsing ignores the value text and writing
            // returns null for the value.
            MultiplexingCategory = AttributeCategory.Identical;
        }

        /// <summary>
        /// Parse from attribute value.
        /// </summary>
        /// <param name="value">The attribute value.</param>
        /// <returns></returns>
        public static new MuxAttribute FromAttributeValue(string value)
        {
            return new MuxAttribute();
        }

        /// <summary>
        /// Get attribute value.
        /// </summary>
        /// <returns></returns>
        protected override string GetAttributeValue()
        {
            // Null here means the attribute has no value.
            return null;
        }
    }
}
