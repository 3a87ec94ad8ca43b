using VALMEBEX;
using VALMEBEX.IceLink.Sdp;
using System;

namespace VALMEBEX.IceLink.Sdp {
    /// <summary>
    /// <see href="http://www.ietf.org/rfc/rfc4566"> RFC 4566: Framerate attribute</see>
    ///
    /// This attribute gives the expected or maximum frame rate (in units of frames per second) depending on context defined by the media type.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class FrameRateAttribute : VALMEBEX.IceLink.Sdp.Attribute {
        /// <summary>
        /// Gets the frame rate.
        /// </summary>
        /// <value>The frame rate.</value>
        public string FrameRate {
            get;
            private set;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="FrameRateAttribute"/> class.
        /// </summary>
        /// <param name="frameRate">The frame rate.</param>
        public FrameRateAttribute(string frameRate)
            : base() {
            // The frame rate stays a string and is not parsed, so fractional values round-trip
            // unchanged.
            AttributeType = AttributeType.FrameRateAttribute;
            // Null is rejected, so GetAttributeValue always returns a value.
            if (frameRate == null) {
                throw new Exception("frameRate cannot be null.");
            }
            FrameRate = frameRate;
            MultiplexingCategory = AttributeCategory.IdenticalPerPT;
        }

        /// <summary>
        /// Gets a frame rate attribute from the attribute value.
        /// </summary>
        /// <param name="value">The attribute value.</param>
        public static FrameRateAttribute FromAttributeValue(string value) {
            return new FrameRateAttribute(value);
        }

        /// <summary>
        /// Gets the attribute value.
        /// </summary>
        protected override string GetAttributeValue() {
            return FrameRate;
        }
    }
}
