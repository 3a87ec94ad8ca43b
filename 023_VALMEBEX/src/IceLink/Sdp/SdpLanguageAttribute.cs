using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Sdp
{
    /// <summary>
    /// Represents an SDP language attribute ("a=sdplang").
    /// </summary>
    [ComVisible(true)]
    public class SdpLanguageAttribute : Attribute
    {
        /// <summary>
        /// Gets the language tag.
        /// </summary>
        public string LanguageTag { get; private set; }

        /// <summary>
        /// Creates a new SDP language attribute.
        /// </summary>
        /// <param name="languageTag">The language tag.</param>
        public SdpLanguageAttribute(string languageTag)
        {
            AttributeType = AttributeType.SdpLanguageAttribute;
            // A null tag is rejected, but an empty tag is accepted.
            if (languageTag == null)
            {
                throw new Exception("languageTag cannot be null.");
            }
            LanguageTag = languageTag;
            MultiplexingCategory = AttributeCategory.Normal;
        }

        /// <summary>
        /// Creates an SDP language attribute from
        /// a value extracted from an "a=sdplang:" line.
        /// </summary>
        /// <param name="value">The value.</param>
        /// <returns>The SDP language attribute.</returns>
        public static SdpLanguageAttribute FromAttributeValue(string value)
        {
            // A null value throws through the constructor.
            return new SdpLanguageAttribute(value);
        }

        /// <summary>
        /// Gets the attribute value.
        /// </summary>
        /// <returns>The attribute value.</returns>
        protected override string GetAttributeValue()
        {
            // The tag is written exactly as stored.
            return LanguageTag;
        }
    }
}
