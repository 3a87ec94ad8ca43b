using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Stun
{
	/// <summary>
	/// Unknown attributes attribute.
	/// </summary>
	[ComVisible(true)]
	public class UnknownAttributesAttribute
		: Attribute
	{
		/// <summary>
		/// Gets the attribute types.
		/// </summary>
		public int[] Types { get; set; }

		/// <summary>
		/// Gets the type value.
		/// </summary>
		public override int TypeValue
		{
			get
			{
				return Attribute.UnknownAttributesType;
			}
		}

		/// <summary>
		/// Constructs a new attribute.
		/// </summary>
		public UnknownAttributesAttribute()
		{

		}

		/// <summary>
		/// Reads a new attribute value from an existing byte array.
		/// </summary>
		/// <param name="buffer">The data buffer to read from.</param>
		/// <param name="offset">The offset into the buffer at which to start reading.</param>
		/// <param name="length">The length of the value.</param>
		public static UnknownAttributesAttribute ReadValueFrom(DataBuffer buffer, int offset, int length)
		{
			// Each type takes 2 bytes, so an odd length drops its last byte. For example, length 7
			// yields 3 types.
			var unknownTypes = new int[length / 2];
			for (int i = 0; i < unknownTypes.Length; i++)
			{
				// Read16 moves offset past the 2 bytes just read, so the loop walks the value
				// without index arithmetic.
				unknownTypes[i] = buffer.Read16(offset, out offset);
			}

			return new UnknownAttributesAttribute { Types = unknownTypes };
		}

		// value

		/// <summary>
		/// Gets the length of this attribute value, in bytes.
		/// </summary>
		protected override int GetValueLength()
		{
			// Two bytes per type, matching ReadValueFrom. Types must not be null here or in
			// WriteValueTo.
			return Types.Length * 2;
		}

		/// <summary>
		/// Writes this attribute value into the given buffer.
		/// </summary>
		/// <param name="buffer">The buffer into which to write the value.</param>
		/// <param name="offset">The offset into the buffer at which to start writing the value.</param>
		protected override void WriteValueTo(DataBuffer buffer, int offset)
		{
			foreach (int type in Types)
			{
				buffer.Write16(type, offset, out offset);
			}
		}
	}
}
