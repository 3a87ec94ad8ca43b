using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Sdp
{
    /// <summary>
    /// Represents well known video source orientations.
    /// </summary>
    [ComVisible(true)]
    public static class Orientation
    {
        /// <summary>
        /// Portrait orientation.
        /// </summary>
        public static string Portrait
        {
            get
            {
                // These are plain string constants, and OrientationAttribute accepts any string,
                // not only these.
                return "portrait";
            }
        }

        /// <summary>
        /// Landscape orientation.
        /// </summary>
        public static string Landscape
        {
            get
            {
                return "landscape";
            }
        }

        /// <summary>
        /// Seascape orientation.
        /// </summary>
        public static string Seascape
        {
            get
            {
                return "seascape";
            }
        }
    }

    /// <summary>
    /// Represents an orientation attribute ("a=orient").
    /// </summary>
    [ComVisible(true)]
    public class OrientationAttribute : Attribute
    {
        /// <summary>
        /// Gets the orientation.
        /// </summary>
        public string Orientation { get; private set; }

        /// <summary>
        /// Creates a new orientation attribute.
        /// </summary>
        /// <param name="orientation">The orientation.</param>
        public OrientationAttribute(string orientation)
        {
            AttributeType = AttributeType.OrientationAttribute;
            // The value is not checked against the Orientation constants, so an unknown value
            // passes through unchanged.
            Orientation = orientation;
            MultiplexingCategory = AttributeCategory.Normal;
        }

        /// <summary>
        /// Creates an orientation attribute from
        /// a value extracted from an "a=orient:" line.
        /// </summary>
        /// <param name="value">The value.</param>
        /// <returns>The orientation attribute.</returns>
        public static OrientationAttribute FromAttributeValue(string value)
        {
            // The parsed value is kept as-is; any text is accepted.
            return new OrientationAttribute(value);
        }

        /// <summary>
        /// Gets the attribute value.
        /// </summary>
        /// <returns>The attribute value.</returns>
        protected override string GetAttributeValue()
        {
            // A null orientation writes a null value.
            return Orientation;
        }
    }
}
