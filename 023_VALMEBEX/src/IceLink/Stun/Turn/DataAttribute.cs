using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Stun.Turn
{
	/// <summary>
	/// DATA attribute as described in TURN 14.4.
	/// </summary>
	[ComVisible(true)]
	public class DataAttribute
		: Attribute
	{
		private DataAttribute()
		{

		}

		/// <summary>
		/// Constructs a DATA attribute.
		/// </summary>
		/// <param name="data">Data.</param>
		public DataAttribute(DataBuffer data)
		{
			Data = data;
		}

		/// <summary>
		/// Reads a new attribute value from an existing byte array.
		/// </summary>
		/// <param name="buffer">The data buffer to read from.</param>
		/// <param name="offset">The offset into the buffer at which to start reading.</param>
		/// <param name="length">The length of the value.</param>
		public static DataAttribute ReadValueFrom(DataBuffer buffer, int offset, int length)
		{
			// Subset takes length bytes starting at offset; the attribute holds that range rather
			// than parsing it.
			return new DataAttribute
			{
				Data = buffer.Subset(offset, length)
			};
		}

		/// <summary>
		/// Gets or sets the data.
		/// </summary>
		public DataBuffer Data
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
				return Attribute.DataType;
			}
		}

		// value

		/// <summary>
		/// Gets the length of this attribute value, in bytes.
		/// </summary>
		protected override int GetValueLength()
		{
			// The length is the payload length as is; Data must not be null when the attribute is
			// encoded or printed.
			return Data.Length;
		}

		/// <summary>
		/// Writes this attribute value into the given buffer.
		/// </summary>
		/// <param name="buffer">The buffer into which to write the value.</param>
		/// <param name="offset">The offset into the buffer at which to start writing the value.</param>
		protected override void WriteValueTo(DataBuffer buffer, int offset)
		{
			buffer.Write(Data, offset);
		}

		/// <summary>
		/// Gets a string representation of this object.
		/// </summary>
		public override string ToString()
		{
			return string.Format("DATA ({0} bytes)", Data.Length.ToString());
		}
	}
}
