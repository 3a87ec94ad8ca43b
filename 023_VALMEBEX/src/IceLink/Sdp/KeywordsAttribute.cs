using VALMEBEX;
using VALMEBEX.IceLink.Sdp;
using System;

namespace VALMEBEX.IceLink.Sdp {
    /// <summary>
    /// <see href="http://www.ietf.org/rfc/rfc4566"> RFC 4566: Keywords attribute</see>
    ///
    /// This attribute gives media stream keywords. Client user interfaces MAY use this attribute to assist a user in locating desired session content.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class KeywordsAttribute : Attribute {
        /// <summary>
        /// Gets the keywords.
        /// </summary>
        /// <value>The keywords.</value>
        public string Keywords {
            get;
            private set;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="KeywordsAttribute"/> class.
        /// </summary>
        /// <param name="keywords">The keywords.</param>
        public KeywordsAttribute(string keywords)
            : base() {
            AttributeType = AttributeType.KeywordsAttribute;
            // Null is rejected so GetAttributeValue never returns null. The text is kept verbatim
            // and not split into separate keywords.
            if(keywords == null) {
                throw new Exception("keywords cannot be null.");
            }
            Keywords = keywords;
            MultiplexingCategory = AttributeCategory.Normal;
        }

        /// <summary>
        /// Gets a keywords attribute from the attribute value.
        /// </summary>
        /// <param name="value">The attribute value.</param>
        public static KeywordsAttribute FromAttributeValue(string value) {
            return new KeywordsAttribute(value);
        }

        /// <summary>
        /// Gets the attribute value.
        /// </summary>
        protected override string GetAttributeValue() {
            return Keywords;
        }
    }
}
