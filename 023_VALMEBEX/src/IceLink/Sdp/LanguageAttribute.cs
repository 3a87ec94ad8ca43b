using VALMEBEX;
using VALMEBEX.IceLink.Sdp;
using System;

namespace VALMEBEX.IceLink.Sdp {
    /// <summary>
    /// <see href="http://www.ietf.org/rfc/rfc4566"> RFC 4566: Language attribute</see>
    ///
    /// This attribute is used to identify the primary language used in the containing session or in a media stream.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class LanguageAttribute : Attribute {
        /// <summary>
        /// Gets the language tag.
        /// </summary>
        /// <value>The language tag.</value>
        public string LanguageTag {
            get;
            private set;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="LanguageAttribute"/> class.
        /// </summary>
        /// <param name="languageTag">The language tag.</param>
        public LanguageAttribute(string languageTag)
            : base() {
            AttributeType = AttributeType.LanguageAttribute;
            // Null is rejected. The tag is stored as given and is not validated against any
            // language-tag grammar.
            if(languageTag == null) {
                throw new Exception("languageTag cannot be null.");
            }
            LanguageTag = languageTag;
            MultiplexingCategory = AttributeCategory.Normal;
        }

        /// <summary>
        /// Gets a language attribute from the attribute value.
        /// </summary>
        /// <param name="value">The attribute value.</param>
        public static LanguageAttribute FromAttributeValue(string value) {
            return new LanguageAttribute(value);
        }

        /// <summary>
        /// Gets the attribute value.
        /// </summary>
        protected override string GetAttributeValue() {
            return LanguageTag;
        }
    }
}
