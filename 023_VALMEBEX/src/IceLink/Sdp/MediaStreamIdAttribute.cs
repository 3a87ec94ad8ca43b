using System;
using System.Linq;
using System.Runtime.InteropServices;
using System.Security.Cryptography;

namespace VALMEBEX.IceLink.Sdp
{
    /// <summary>
    /// Represents a media stream identification attribute ("a=msid").
    /// </summary>
    [ComVisible(true)]
    public class MediaStreamIdAttribute : Attribute
    {
        /// <summary>
        /// Gets the identification tag.
        /// </summary>
        public string IdentificationTag { get; private set; }

        /// <summary>
        /// Creates a new media stream identification attribute.
        /// </summary>
        /// <param name="id">The identification tag.</param>
        public MediaStreamIdAttribute(string id)
        {
            // The tag is stored exactly as given, with no null check or trimming, so a null tag
            // reaches GetAttributeValue unchanged.
            AttributeType = AttributeType.MediaStreamIdAttribute;
            IdentificationTag = id;
            MultiplexingCategory = AttributeCategory.Normal;
        }

        /// <summary>
        /// Gets the attribute value.
        /// </summary>
        /// <returns>The attribute value.</returns>
        protected override string GetAttributeValue()
        {
            // This is the whole value after "a=msid:", so whatever the constructor received is
            // written back verbatim.
            return IdentificationTag;
        }

        /// <summary>
        /// Creates a media stream identifier attribute from
        /// a value extracted from an "a=msid:" line.
        /// </summary>
        /// <param name="value">The value.</param>
        /// <returns>The media stream identifier attribute.</returns>
        public static MediaStreamIdAttribute FromAttributeValue(string value)
        {
            // No splitting happens here; an "msid" value holding several space-separated tokens
            // stays one tag string.
            return new MediaStreamIdAttribute(value);
        }
    }
}
