using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Stun.Turn
{
    /// <summary>
	/// Requested address family attribute.
	/// </summary>
	[ComVisible(true)]
	public class RequestedAddressFamilyAttribute
		: Attribute
	{
		private RequestedAddressFamilyAttribute()
		{

		}

		/// <summary>
		/// Constructs a requested address family attribute.
		/// </summary>
		/// <param name="addressFamily">The address family.</param>
		public RequestedAddressFamilyAttribute(int addressFamily)
		{
			AddressFamily = addressFamily;
		}

		/// <summary>
		/// Reads a new attribute value from an existing byte array.
		/// </summary>
		/// <param name="buffer">The buffer to read from.</param>
		/// <param name="offset">The offset into the buffer at which to start reading.</param>
		public static RequestedAddressFamilyAttribute ReadValueFrom(DataBuffer buffer, int offset)
		{
			// Only the first byte carries the family; the 3 bytes after it are ignored.
			return new RequestedAddressFamilyAttribute
			{
				AddressFamily = buffer.Read8(offset)
			};
		}

		/// <summary>
		/// Gets or sets the address family.
		/// </summary>
		public int AddressFamily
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
				return Attribute.RequestedAddressFamilyType;
			}
		}

		// value

		/// <summary>
		/// Gets the length of this attribute value, in bytes.
		/// </summary>
		protected override int GetValueLength()
		{
			// 1 byte of family plus 3 zero bytes gives a 4-byte value.
			return 4;
		}

		/// <summary>
		/// Writes this attribute value into the given buffer.
		/// </summary>
		/// <param name="buffer">The buffer into which to write the value.</param>
		/// <param name="offset">The offset into the buffer at which to start writing the value.</param>
		protected override void WriteValueTo(DataBuffer buffer, int offset)
		{
			// Write8 moves offset forward by one so that the 24-bit zero padding follows the
			// family byte.
			buffer.Write8(AddressFamily, offset, out offset);
			buffer.Write24(0, offset);
		}

		/// <summary>
		/// Gets a string representation of this object.
		/// </summary>
		public override string ToString()
		{
			return string.Format("REQUESTED-ADDRESS-FAMILY {0}", AddressFamily.ToString());
		}
	}
}
