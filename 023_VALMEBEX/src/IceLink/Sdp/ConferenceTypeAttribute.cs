using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Sdp
{
    /// <summary>
    /// Lists conference types.
    /// </summary>
    [ComVisible(true)]
    public static class ConferenceType
    {
        /// <summary>
        /// Broadcast.
        /// </summary>
        public static string Broadcast
        {
            // These are the exact lowercase tokens expected after "a=type:". "H332" keeps its
            // capital letter. Other strings are also accepted by ConferenceTypeAttribute.
            get { return "broadcast"; }
        }


        /// <summary>
        /// Meeting.
        /// </summary>
        public static string Meeting
        {
            get { return "meeting"; }
        }

        /// <summary>
        /// Moderated.
        /// </summary>
        public static string Moderated
        {
            get { return "moderated"; }
        }

        /// <summary>
        /// Test.
        /// </summary>
        public static string Test
        {
            get { return "test"; }
        }

        /// <summary>
        /// H332.
        /// </summary>
        public static string H332
        {
            get { return "H332"; }
        }
    }

    /// <summary>
    /// Represents the conference type.
    /// </summary>
    [ComVisible(true)]
    public class ConferenceTypeAttribute : Attribute
    {
        /// <summary>
        /// The conference type.
        /// </summary>
        public string ConferenceType { get; private set; }

        /// <summary>
        /// Creates an instance of the ConferenceTypeAttribute class.
        /// </summary>
        /// <param name="conferenceType"></param>
        public ConferenceTypeAttribute(string conferenceType)
        {
            // A missing value, as in a bare "a=type" line, reaches this constructor as null and
            // throws, so Attribute.CreateAttribute fails instead of falling back to
            // UnknownAttribute.
            this.AttributeType = VALMEBEX.IceLink.Sdp.AttributeType.ConferenceTypeAttribute;
            if (conferenceType == null) { throw new Exception("conferenceType cannot be null."); }
            this.ConferenceType = conferenceType;
            this.MultiplexingCategory = AttributeCategory.Normal;
        }

        /// <summary>
        /// Creates a ConferenceType attribute using the specified value.
        /// </summary>
        /// <param name="value"></param>
        /// <returns></returns>
        public static ConferenceTypeAttribute FromAttributeValue(string value)
        {
            // The value is not checked against the ConferenceType list; any string is kept and
            // written back as is.
            return new ConferenceTypeAttribute(value);
        }

        protected override string GetAttributeValue()
        {
            // Written back without normalization, so the case of the value is preserved.
            return this.ConferenceType;
        }
    }
}
