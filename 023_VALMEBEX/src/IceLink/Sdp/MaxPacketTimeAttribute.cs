using VALMEBEX;
using VALMEBEX.IceLink.Sdp;
using System;

namespace VALMEBEX.IceLink.Sdp {
    /// <summary>
    /// <see href="http://www.ietf.org/rfc/rfc3266"> RFC 3266: maxptime attribute</see>
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class MaxPacketTimeAttribute : Attribute {
        /// <summary>
        /// Gets the maximum length of the packet time in milliseconds.
        /// </summary>
        /// <value>The packet time.</value>
        public int MaxPacketTime {
            get;
            private set;
        }

        /// <summary>
        /// Used by FromAttributeValue so the parsed value can be set through the private setter.
        /// </summary>
        private MaxPacketTimeAttribute()
            : base() {
            AttributeType = AttributeType.MaxPacketTimeAttribute;
            MultiplexingCategory = AttributeCategory.IdenticalPerPT;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="MaxPacketTimeAttribute"/> class.
        /// </summary>
        public MaxPacketTimeAttribute(int maxPacketTime)
            : this() {
            MaxPacketTime = maxPacketTime;
        }

        /// <summary>
        /// Gets a max packet time attribute from the attribute value.
        /// </summary>
        /// <param name="value">The attribute value.</param>
        public static MaxPacketTimeAttribute FromAttributeValue(string value) {
            // The value must be an integer number of milliseconds, e.g. "120".
            var mpt = ParseAssistant.ParseIntegerValue(value);
            return new MaxPacketTimeAttribute() {
                MaxPacketTime = mpt
            };
        }

        /// <summary>
        /// Gets the attribute value.
        /// </summary>
        protected override string GetAttributeValue() {
            return MaxPacketTime.ToString();
        }
    }
}
