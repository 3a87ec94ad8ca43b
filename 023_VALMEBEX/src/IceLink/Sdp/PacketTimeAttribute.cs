using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Sdp
{
    /// <summary>
    /// Represents a packet time attribute ("a=ptime").
    /// </summary>
    [ComVisible(true)]
    public class PacketTimeAttribute : Attribute
    {
        /// <summary>
        /// Gets the packet time.
        /// </summary>
        public int PacketTime { get; private set; }

        /// <summary>
        /// This constructor exists so parsing can set PacketTime through the object initializer.
        /// </summary>
        private PacketTimeAttribute()
        {
            AttributeType = AttributeType.PacketTimeAttribute;
            // The packet time falls in the identical-per-payload-type category for multiplexing.
            MultiplexingCategory = AttributeCategory.IdenticalPerPT;
        }

        /// <summary>
        /// Creates a new packet time attribute.
        /// </summary>
        /// <param name="packetTime">The packet time.</param>
        public PacketTimeAttribute(int packetTime)
            : this()
        {
            // No range check is made; zero or negative values are written as given.
            PacketTime = packetTime;
        }

        /// <summary>
        /// Creates a packet time attribute from
        /// a value extracted from an "a=ptime:" line.
        /// </summary>
        /// <param name="value">The value.</param>
        /// <returns>The packet time attribute.</returns>
        public static PacketTimeAttribute FromAttributeValue(string value)
        {
            // The value is parsed as an integer with no range check.
            return new PacketTimeAttribute()
            {
                PacketTime = ParseAssistant.ParseIntegerValue(value)
            };
        }

        /// <summary>
        /// Gets the attribute value.
        /// </summary>
        /// <returns>The attribute value.</returns>
        protected override string GetAttributeValue()
        {
            // The value is written as an integer in the current culture's format.
            return PacketTime.ToString();
        }
    }
}
