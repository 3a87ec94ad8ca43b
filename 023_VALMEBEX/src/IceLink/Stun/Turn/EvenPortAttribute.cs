using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Stun.Turn
{
	/// <summary>
	/// EVEN-PORT attribute as described in TURN 14.6.
	/// </summary>
	[ComVisible(true)]
	public class EvenPortAttribute
		: Attribute
	{
		private EvenPortAttribute()
		{

		}

		/// <summary>
		/// Constructs an EVEN-PORT attribute.
		/// </summary>
		/// <param name="reserveNextHigher">Reserve next higher.</param>
		public EvenPortAttribute(bool reserveNextHigher)
		{
			ReserveNextHigher = reserveNextHigher;
		}

		/// <summary>
		/// Reads a new attribute value from an existing byte array.
		/// </summary>
		/// <param name="buffer">The data buffer to read from.</param>
		/// <param name="offset">The offset into the buffer at which to start reading.</param>
		public static EvenPortAttribute ReadValueFrom(DataBuffer buffer, int offset)
		{
			// Only the top bit of the first byte is used; the other 7 bits are ignored.
			return new EvenPortAttribute
			{
				ReserveNextHigher = (buffer.Read8(offset) & 0x80) == 0x80
			};
		}

		/// <summary>
		/// Gets or sets reserve next higher.
		/// </summary>
        public bool ReserveNextHigher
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
				return Attribute.EvenPortType;
			}
		}

		// value

		/// <summary>
		/// Gets the length of this attribute value, in bytes.
		/// </summary>
		protected override int GetValueLength()
		{
			// The value is exactly 1 byte, holding the flag in bit 0x80.
			return 1;
		}

		/// <summary>
		/// Writes this attribute value into the given buffer.
		/// </summary>
		/// <param name="buffer">The buffer into which to write the value.</param>
		/// <param name="offset">The offset into the buffer at which to start writing the value.</param>
		protected override void WriteValueTo(DataBuffer buffer, int offset)
		{
			// The flag maps to 0x80 when set and 0x00 otherwise, matching the read mask.
			buffer.Write8(ReserveNextHigher ? 0x80 : 0x00, offset);
		}

		/// <summary>
		/// Gets a string representation of this object.
		/// </summary>
		public override string ToString()
		{
			return string.Format("EVEN-PORT ({0}reserve next higher)", ReserveNextHigher ? "" : "don't ");
		}
	}
}
