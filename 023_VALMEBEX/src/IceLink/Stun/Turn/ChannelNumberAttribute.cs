using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Stun.Turn
{
	/// <summary>
	/// Channel Number attribute as described in TURN 14.1.
	/// </summary>
	[ComVisible(true)]
	public class ChannelNumberAttribute
		: Attribute
	{
		/// <summary>
		/// Used by ReadValueFrom through an object initializer.
		/// </summary>
		private ChannelNumberAttribute()
		{

		}

		/// <summary>
		/// Constructs a channel number attribute.
		/// </summary>
		/// <param name="channelNumber">Channel number.</param>
		public ChannelNumberAttribute(int channelNumber)
		{
			ChannelNumber = channelNumber;
		}

		/// <summary>
		/// Reads a new attribute value from an existing byte array.
		/// </summary>
		/// <param name="buffer">The data buffer to read from.</param>
		/// <param name="offset">The offset into the buffer at which to start reading.</param>
		public static ChannelNumberAttribute ReadValueFrom(DataBuffer buffer, int offset)
		{
			// Only the first 2 bytes are read; the 2 bytes after them are ignored.
			return new ChannelNumberAttribute
			{
				ChannelNumber = buffer.Read16(offset)
			};
		}

        /// <summary>
		/// Gets or sets the channel number.
		/// </summary>
		public int ChannelNumber
		{
			get; set;
		}

		/// <summary>
		/// Gets the type value.
		/// </summary>
		public override int TypeValue
		{
			get
			{
				return Attribute.ChannelNumberType;
			}
		}

		// value

		/// <summary>
		/// Gets the length of this attribute value, in bytes.
		/// </summary>
		protected override int GetValueLength()
		{
			// 2 bytes of channel number followed by 2 zero bytes, making a 4-byte value.
			return 4;
		}

		/// <summary>
		/// Writes this attribute value into the given buffer.
		/// </summary>
		/// <param name="buffer">The buffer into which to write the value.</param>
		/// <param name="offset">The offset into the buffer at which to start writing the value.</param>
		protected override void WriteValueTo(DataBuffer buffer, int offset)
		{
			// Write16 moves offset forward so that the following zero padding lands at +2.
			buffer.Write16(ChannelNumber, offset, out offset);
			buffer.Write16(0, offset);
		}

		/// <summary>
		/// Gets a string representation of this object.
		/// </summary>
		public override string ToString()
		{
			return string.Format("CHANNEL-NUMBER {0}", ChannelNumber.ToString());
		}
    }
}
