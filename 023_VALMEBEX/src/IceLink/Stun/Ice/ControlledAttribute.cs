using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Stun.Ice
{
	/// <summary>
	/// ICE-CONTROLLED attribute as described in ICE 18.1.3.
	/// </summary>
	[ComVisible(true)]
	public class ControlledAttribute
		: Attribute
	{
		/// <summary>
		/// Used by ReadValueFrom through an object initializer.
		/// </summary>
		private ControlledAttribute()
		{

		}

		/// <summary>
		/// Constructs an ICE-CONTROLLED attribute.
		/// </summary>
		/// <param name="value">Value.</param>
		public ControlledAttribute(long value)
		{
			Value = value;
		}

		/// <summary>
		/// Reads a new attribute value from an existing byte array.
		/// </summary>
		/// <param name="buffer">The data buffer to read from.</param>
		/// <param name="offset">The offset into the buffer at which to start reading.</param>
		public static ControlledAttribute ReadValueFrom(DataBuffer buffer, int offset)
		{
			// The full 8 bytes are read as a signed 64-bit value; a large unsigned value on the
			// wire appears negative here.
			return new ControlledAttribute
			{
				Value = buffer.Read64(offset)
			};
		}

		/// <summary>
		/// Gets or sets the value.
		/// </summary>
        public long Value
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
				return Attribute.ControlledType;
			}
		}

		// value

		/// <summary>
		/// Gets the length of this attribute value, in bytes.
		/// </summary>
		protected override int GetValueLength()
		{
			// The value is a fixed 8 bytes, matching Read64 and Write64.
			return 8;
		}

		/// <summary>
		/// Writes this attribute value into the given buffer.
		/// </summary>
		/// <param name="buffer">The buffer into which to write the value.</param>
		/// <param name="offset">The offset into the buffer at which to start writing the value.</param>
		protected override void WriteValueTo(DataBuffer buffer, int offset)
		{
			// Writes all 64 bits, so any long round-trips unchanged.
			buffer.Write64(Value, offset);
		}

		/// <summary>
		/// Gets a string representation of this object.
		/// </summary>
		public override string ToString()
		{
			return string.Format("ICE-CONTROLLED {0}", Value.ToString());
		}
	}
}
