using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Sdp
{
    /// <summary>
    /// Represents an attribute that specifies the character set.
    /// </summary>
    [ComVisible(true)]
    public class CharacterSetAttribute : Attribute
    {
        /// <summary>
        /// The character set name.
        /// </summary>
        public string CharacterSet { get; private set; }

        /// <summary>
        /// Creates an instance of the CharacterSetAttribute class.
        /// </summary>
        /// <param name="characterSet"></param>
        public CharacterSetAttribute(string characterSet)
        {
            // A bare "a=charset" with no value throws when parsed, because the factory passes null
            // straight to this constructor.
            if (characterSet == null) { throw new Exception("characterSet cannot be null."); }
            this.AttributeType = VALMEBEX.IceLink.Sdp.AttributeType.CharacterSetAttribute;
            this.CharacterSet = characterSet;
            this.MultiplexingCategory = AttributeCategory.Normal;
        }

        /// <summary>
        /// Creates a CharacterSetAttribute attribute using the specified value.
        /// </summary>
        /// <param name="value"></param>
        /// <returns></returns>
        public static CharacterSetAttribute FromAttributeValue(string value)
        {
            return new CharacterSetAttribute(value);
        }

        protected override string GetAttributeValue()
        {
            // The text is written back exactly as parsed, after trimming.
            return this.CharacterSet;
        }
    }
}
