using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Sdp
{
    /// <summary>
    /// Represents an attribute that specifies the conference category.
    /// </summary>
    [ComVisible(true)]
    public class CategoryAttribute : Attribute
    {
        /// <summary>
        /// The conference category.
        /// </summary>
        public string Category { get; private set; }

        /// <summary>
        /// Creates an instance of the CategoryAttribute class.
        /// </summary>
        /// <param name="category"></param>
        public CategoryAttribute(string category)
        {
            this.AttributeType = VALMEBEX.IceLink.Sdp.AttributeType.CategoryAttribute;
            // The type is assigned before the null check, but the throw still aborts construction.
            // A bare "a=cat" line (null value) therefore throws during parsing.
            if (category == null) { throw new Exception("category cannot be null."); }
            this.MultiplexingCategory = AttributeCategory.Normal;
            this.Category = category;
        }

        /// <summary>
        /// Creates a CategoryAttribute attribute using the specified value.
        /// </summary>
        /// <param name="value"></param>
        /// <returns></returns>
        public static CategoryAttribute FromAttributeValue(string value)
        {
            // The value is passed through as is, so "a=cat" without a colon throws here.
            return new CategoryAttribute(value);
        }

        /// <summary>
        /// Gets the attribute value.
        /// </summary>
        protected override string GetAttributeValue()
        {
            return this.Category;
        }
    }
}
