using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Stun.Turn
{
	/// <summary>
	/// DONT-FRAGMENT attribute as described in TURN 14.5.
	/// </summary>
	[ComVisible(true)]
	public class DontFragmentAttribute
		: Attribute
	{
		/// <summary>
		/// Constructs a DONT-FRAGMENT attribute.
		/// </summary>
		public DontFragmentAttribute()
		{

		}

		/// <summary>
		/// Reads a new attribute value from an existing byte array.
		/// </summary>
		/// <param name="buffer">The data buffer to read from.</param>
		/// <param name="offset">The offset into the buffer at which to start reading.</param>
		public static DontFragmentAttribute ReadValueFrom(DataBuffer buffer, int offset)
		{
			// The attribute has no value; its presence alone is the signal, so nothing is read.
			return new DontFragmentAttribute();
		}

		/// <summary>
		/// Gets the type value.
		/// </summary>
		public override int TypeValue
		{
			get
			{
				return Attribute.DontFragmentType;
			}
		}

		// value

		/// <summary>
		/// Gets the length of this attribute value, in bytes.
		/// </summary>
		protected override int GetValueLength()
		{
			// A zero-length value means only the attribute header is written.
			return 0;
		}

		/// <summary>
		/// Writes this attribute value into the given buffer.
		/// </summary>
		/// <param name="buffer">The buffer into which to write the value.</param>
		/// <param name="offset">The offset into the buffer at which to start writing the value.</param>
		protected override void WriteValueTo(DataBuffer buffer, int offset)
		{
		}

		/// <summary>
		/// Gets a string representation of this object.
		/// </summary>
		public override string ToString()
		{
			return string.Format("DONT-FRAGMENT");
		}
	}
}
