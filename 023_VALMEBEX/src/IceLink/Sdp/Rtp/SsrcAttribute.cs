using System;
using System.Linq;
using System.Text;

namespace VALMEBEX.IceLink.Sdp.Rtp
{
    /// <summary>
    /// A class for parsing and encoding RTP SSRC attributes (a=ssrc of RFC 5576).
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class SsrcAttribute : Attribute
    {
        /// <summary>
        /// Create an RTP SSRC attribute.
        /// </summary>
        /// <param name="synchronizationSource">The synchronization source.</param>
        /// <param name="attributeName">The attribute name.</param>
        public SsrcAttribute(long synchronizationSource, string attributeName)
            : this(synchronizationSource, attributeName, null)
        {
        }

        /// <summary>
        /// Create an RTP SSRC attribute.
        /// </summary>
        /// <param name="synchronizationSource">The synchronization source.</param>
        /// <param name="attributeName">The attribute name.</param>
        /// <param name="attributeValue">The attribute value. Can be null.</param>
        public SsrcAttribute(long synchronizationSource, string attributeName, string attributeValue)
            : this()
        {
            // Only the name is required; a null or empty value means "source name" with no colon.
            if (string.IsNullOrEmpty(attributeName))
            {
                throw new Exception("attributeName cannot be null.");
            }

            SynchronizationSource = synchronizationSource;
            Name = attributeName;
            Value = attributeValue;
        }

        private SsrcAttribute()
        {
            AttributeType = AttributeType.RtpSsrcAttribute;
            MultiplexingCategory = AttributeCategory.Normal;
        }

        /// <summary>
        /// Parse from attribute value.
        /// </summary>
        /// <param name="value">The attribute value.</param>
        /// <returns></returns>
        public static new SsrcAttribute FromAttributeValue(string value)
        {
            int index = value.IndexOf(" ");
            long synchronizationSource = ParseAssistant.ParseLongValue(value.Substring(0, index));
            value = value.Substring(index + 1);
            // The text is split at the first colon, so a value such as "a:b:c" keeps its later
            // colons.
            index = value.IndexOf(":");
            string attributeName = null;
            string attributeValue = null;
            if (index == -1)
            {
                attributeName = value;
            }
            else
            {
                attributeName = value.Substring(0, index);
                value = value.Substring(index + 1);
                attributeValue = value;
            }
            return new SsrcAttribute()
            {
                SynchronizationSource = synchronizationSource,
                Name = attributeName,
                Value = attributeValue
            };
        }

        /// <summary>
        /// Get attribute value.
        /// </summary>
        /// <returns></returns>
        protected override string GetAttributeValue()
        {
            StringBuilder builder = new StringBuilder();
            builder.Append(SynchronizationSource.ToString());
            builder.Append(" ");
            builder.Append(Name);
            // An empty Value is written like null, so "1 cname:" comes back as Value "" and is
            // written out as "1 cname".
            if (!string.IsNullOrEmpty(Value))
            {
                builder.Append(":");
                builder.Append(Value);
            }
            return builder.ToString();
        }

        /// <summary>
        /// The synchronization source.
        /// </summary>
        public long SynchronizationSource
        {
            get;
            private set;
        }

        /// <summary>
        /// The attribute name.
        /// </summary>
        public string Name
        {
            get;
            private set;
        }

        /// <summary>
        /// The attribute value.
        /// </summary>
        public string Value
        {
            get;
            set;
        }
    }
}
