using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Stun.Turn
{
	/// <summary>
	/// LIFETIME attribute as described in TURN 14.2.
	/// </summary>
	[ComVisible(true)]
	public class LifetimeAttribute
		: Attribute
	{
		private LifetimeAttribute()
		{

		}

		/// <summary>
		/// Constructs a LIFETIME attribute.
		/// </summary>
		/// <param name="lifetime">Lifetime.</param>
		public LifetimeAttribute(long lifetime)
		{
			Lifetime = lifetime;
		}

		/// <summary>
		/// Reads a new attribute value from an existing byte array.
		/// </summary>
		/// <param name="buffer">The data buffer to read from.</param>
		/// <param name="offset">The offset into the buffer at which to start reading.</param>
		public static LifetimeAttribute ReadValueFrom(DataBuffer buffer, int offset)
		{
			// The unsigned 32-bit value is read into a long so that the full range stays
			// non-negative.
			return new LifetimeAttribute
			{
				Lifetime = buffer.Read32(offset)
			};
		}

		/// <summary>
		/// Gets or sets lifetime.
		/// </summary>
        public long Lifetime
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
				return Attribute.LifetimeType;
			}
		}

		// value

		/// <summary>
		/// Gets the length of this attribute value, in bytes.
		/// </summary>
		protected override int GetValueLength()
		{
			// The value is a fixed 4 bytes; a Lifetime outside 32 bits will not round-trip.
			return 4;
		}

		/// <summary>
		/// Writes this attribute value into the given buffer.
		/// </summary>
		/// <param name="buffer">The buffer into which to write the value.</param>
		/// <param name="offset">The offset into the buffer at which to start writing the value.</param>
		protected override void WriteValueTo(DataBuffer buffer, int offset)
		{
			buffer.Write32(Lifetime, offset);
		}

		/// <summary>
		/// Gets a string representation of this object.
		/// </summary>
		public override string ToString()
		{
			return string.Format("LIFETIME {0}", Lifetime.ToString());
		}
	}
}
