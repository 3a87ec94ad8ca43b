using System;
using System.Linq;

namespace VALMEBEX.IceLink.Sdp.Rtcp
{
    /// <summary>
    /// A class for parsing and encoding RTCP feedback attributes (a=rtcp-fb of RFC 4585).
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class FeedbackAttribute : VALMEBEX.IceLink.Sdp.Attribute
    {
        /// <summary>
        /// Create an RTCP feedback attribute.
        /// </summary>
        /// <param name="payloadType">The payload type.</param>
        /// <param name="type">The type.</param>
        public FeedbackAttribute(int payloadType, string type)
            : this(payloadType, type, null)
        {
        }

        /// <summary>
        /// Create an RTCP feedback attribute.
        /// </summary>
        /// <param name="payloadType">The payload type.</param>
        /// <param name="type">The type.</param>
        /// <param name="subtype">The subtype. Can be null.</param>
        public FeedbackAttribute(int payloadType, string type, string subtype)
            : this()
        {
            PayloadType = payloadType;
            Type = type;
            SubType = subtype;
        }

        private FeedbackAttribute()
        {
            AttributeType = AttributeType.RtcpFeedbackAttribute;
            // Feedback uses the IdenticalPerPT multiplexing category, matching its scoping per
            // payload type.
            MultiplexingCategory = AttributeCategory.IdenticalPerPT;
        }

        /// <summary>
        /// Parse from attribute value.
        /// </summary>
        /// <param name="value">The attribute value.</param>
        /// <returns></returns>
        public static new FeedbackAttribute FromAttributeValue(string value)
        {
            // When the payload type text is "*", this stays at -1, the wildcard value.
            int payloadType = WildcardPayloadType;
            // Text without a space logs an error and returns null, unlike the other parsers, which
            // throw; callers must handle the null.
            int index = value.IndexOf(" "); if (index < 0) { Log.Error("Could not parse SDP attribute (RTCP feedback): " + value); return null; }
            string payloadTypeStr = value.Substring(0, index);
            if (payloadTypeStr != "*")
            {
                payloadType = ParseAssistant.ParseIntegerValue(payloadTypeStr);
            }

            value = value.Substring(index + 1);
            string type = value;
            string subtype = null;
            index = value.IndexOf(" ");
            if (index >= 0)
            {
                type = value.Substring(0, index);
                value = value.Substring(index + 1);
                // Everything after the second space becomes the subtype, spaces included.
                subtype = value;
            }

            return new FeedbackAttribute()
            {
                PayloadType = payloadType,
                Type = type,
                SubType = subtype
            };
        }

        /// <summary>
        /// Get attribute value.
        /// </summary>
        /// <returns></returns>
        protected override string GetAttributeValue()
        {
            // Any PayloadType equal to -1 is written as "*", so -1 cannot be used as a real
            // payload type.
            string payloadTypeStr = PayloadType != WildcardPayloadType ? PayloadType.ToString() : "*";
            if (SubType != null)
            {
                return string.Format("{0} {1} {2}", payloadTypeStr, Type, SubType);
            }
            else
            {
                return string.Format("{0} {1}", payloadTypeStr, Type);
            }
        }

        /// <summary>
        /// Create a NACK attribute for the given payload type.
        /// </summary>
        /// <param name="payloadType">The payload type.</param>
        /// <returns></returns>
        public static FeedbackAttribute NackAttribute(int payloadType)
        {
            return new FeedbackAttribute(payloadType, FeedbackAttributeType.Nack);
        }

        /// <summary>
        /// Create a PLI NACK attribute for the given payload type.
        /// </summary>
        /// <param name="payloadType">The payload type.</param>
        /// <returns></returns>
        public static FeedbackAttribute NackPliAttribute(int payloadType)
        {
            return new FeedbackAttribute(payloadType, FeedbackAttributeType.Nack, FeedbackAttributeSubType.Pli);
        }

        /// <summary>
        /// Create an SLI NACK attribute for the given payload type.
        /// </summary>
        /// <param name="payloadType">The payload type.</param>
        /// <returns></returns>
        public static FeedbackAttribute NackSliAttribute(int payloadType)
        {
            return new FeedbackAttribute(payloadType, FeedbackAttributeType.Nack, FeedbackAttributeSubType.Sli);
        }

        /// <summary>
        /// Create an RPSI NACK attribute for the given payload type.
        /// </summary>
        /// <param name="payloadType">The payload type.</param>
        /// <returns></returns>
        public static FeedbackAttribute NackRpsiAttribute(int payloadType)
        {
            return new FeedbackAttribute(payloadType, FeedbackAttributeType.Nack, FeedbackAttributeSubType.Rpsi);
        }

        /// <summary>
        /// Create a FIR CCM attribute for the given payload type.
        /// </summary>
        /// <param name="payloadType">The payload type.</param>
        /// <returns></returns>
        public static FeedbackAttribute CcmFirAttribute(int payloadType)
        {
            return new FeedbackAttribute(payloadType, FeedbackAttributeType.Ccm, FeedbackAttributeSubType.Fir);
        }

        /// <summary>
        /// Create an LRR CCM attribute for the given payload type.
        /// </summary>
        /// <param name="payloadType">The payload type.</param>
        /// <returns></returns>
        public static FeedbackAttribute CcmLrrAttribute(int payloadType)
        {
            return new FeedbackAttribute(payloadType, FeedbackAttributeType.Ccm, FeedbackAttributeSubType.Lrr);
        }

        /// <summary>
        /// Create a REMB attribute for the given payload type.
        /// </summary>
        /// <param name="payloadType">The payload type.</param>
        /// <returns></returns>
        public static FeedbackAttribute RembAttribute(int payloadType)
        {
            // REMB is written with the type "goog-remb", as FeedbackAttributeType.Remb defines.
            return new FeedbackAttribute(payloadType, FeedbackAttributeType.Remb);
        }

        /// <summary>
        /// The wildcard payload type.
        /// </summary>
        public static int WildcardPayloadType
        {
            get
            {
                // -1 cannot collide with a valid payload type, which is never negative.
                return -1;
            }
        }

        /// <summary>
        /// The payload type.
        /// </summary>
        public int PayloadType
        {
            get;
            set;
        }

        /// <summary>
        /// The type.
        /// </summary>
        public string Type
        {
            get;
            set;
        }

        /// <summary>
        /// The subtype.
        /// </summary>
        public string SubType
        {
            get;
            set;
        }
    }
}
