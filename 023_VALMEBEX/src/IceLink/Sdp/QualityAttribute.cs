using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Sdp
{
    /// <summary>
    /// Represents a quality attribute ("a=quality").
    /// </summary>
    [ComVisible(true)]
    public class QualityAttribute : Attribute
    {
        /// <summary>
        /// Gets the quality.
        /// </summary>
        public byte Quality { get; private set; }

        /// <summary>
        /// The parse path uses this constructor, which skips the 0 to 10 range check.
        /// </summary>
        private QualityAttribute()
        {
            AttributeType = AttributeType.QualityAttribute;
            MultiplexingCategory = AttributeCategory.Normal;
        }

        /// <summary>
        /// Creates a new quality attribute.
        /// </summary>
        /// <param name="quality">The quality.</param>
        public QualityAttribute(byte quality)
            : this()
        {
            // A byte is never below zero, so only the upper bound of 10 has an effect.
            if (quality < 0 || quality > 10)
            {
                throw new Exception("quality must be a value in the range 0 to 10.");
            }
            Quality = quality;
        }

        /// <summary>
        /// Creates a quality attribute from
        /// a value extracted from an "a=quality:" line.
        /// </summary>
        /// <param name="value">The value.</param>
        /// <returns>The quality attribute.</returns>
        public static QualityAttribute FromAttributeValue(string value)
        {
            // Parsed values above 10 are accepted here, because this path does not call the
            // checking constructor.
            return new QualityAttribute()
            {
                Quality = ParseAssistant.ParseByteValue(value)
            };
        }

        /// <summary>
        /// Gets the attribute value.
        /// </summary>
        /// <returns>The attribute value.</returns>
        protected override string GetAttributeValue()
        {
            return Quality.ToString();
        }
    }
}
