using System;

namespace VALMEBEX.IceLink.Stun
{
    /// <summary>
    /// Represents a STUN realm attribute.
    /// </summary>
#if !SILVERLIGHT
    [System.Runtime.InteropServices.ComVisible(true)]
#endif
    public class RealmAttribute : Attribute
    {
        private string _Value;
        /// <summary>
        /// The value.
        /// </summary>
        public string Value
        {
            get { return _Value; }
            set
            {
                if (value.Length > 127)
                {
                    throw new Exception("value must have fewer than 128 characters.");
                }
                _Value = value;
            }
        }

        /// <summary>
        /// Gets the type value. See RFC 5389 section 15.9.
        /// </summary>
        public override int TypeValue
        {
            get { return Attribute.RealmType; }
        }

        RealmAttribute()
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="RealmAttribute"/> class.
        /// </summary>
        /// <param name="value"></param>
        public RealmAttribute(string value)
        {
            Value = value;
        }

        /// <summary>
        /// Creates an attribute using the specified buffer.
        /// </summary>
        /// <param name="buffer"></param>
        /// <param name="offset"></param>
        /// <param name="length"></param>
        public static RealmAttribute ReadValueFrom(DataBuffer buffer, int offset, int length)
        {
            var value = Utf8.Decode(buffer.Data, buffer.Index + offset, length).Trim();

            // Must chomp null characters. Some STUN servers send hundreds of trailing null characters.
            // This makes the realm attribute appear enormous.
            while (value.EndsWith("\0"))
            {
                value = value.Substring(0, value.Length - 1);
            }

            var attribute = new RealmAttribute();
            attribute.Value = value;
            return attribute;
        }

        /// <summary>
        /// Gets the value length in bytes.
        /// </summary>
        protected override int GetValueLength()
        {
            return Utf8.GetByteCount(Value);
        }

        /// <summary>
        /// Writes the value to the buffer.
        /// </summary>
        /// <param name="buffer"></param>
        /// <param name="offset"></param>
        protected override void WriteValueTo(DataBuffer buffer, int offset)
        {
            buffer.WriteBytes(Utf8.Encode(Value), offset);
        }

        /// <summary>
        /// Returns a friendly description of the attribute.
        /// </summary>
        public override string ToString()
        {
            return string.Format("REALM {0}", Value);
        }
    }
}
