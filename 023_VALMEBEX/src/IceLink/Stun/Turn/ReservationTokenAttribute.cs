using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Stun.Turn
{
	/// <summary>
	/// RESERVATION-TOKEN attribute as described in TURN 14.14.
	/// </summary>
	[ComVisible(true)]
	public class ReservationTokenAttribute
		: Attribute
	{
		/// <summary>
		/// Constructs a RESERVATION-TOKEN attribute.
		/// </summary>
		/// <param name="token">Token.</param>
		public ReservationTokenAttribute(DataBuffer token)
		{
			// The length must be exactly 8; ReadValueFrom goes through this check too, but setting
			// Token later bypasses it.
			if (token.Length != 8)
			{
				throw new Exception("token must be 8 bytes.");
			}
			Token = token;
		}

		/// <summary>
		/// Reads a new attribute value from an existing byte array.
		/// </summary>
		/// <param name="buffer">The data buffer to read from.</param>
		/// <param name="offset">The offset into the buffer at which to start reading.</param>
		public static ReservationTokenAttribute ReadValueFrom(DataBuffer buffer, int offset)
		{
			return new ReservationTokenAttribute(buffer.Subset(offset, 8));
		}

		/// <summary>
		/// Gets or sets the token.
		/// </summary>
		public DataBuffer Token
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
				return Attribute.ReservationTokenType;
			}
		}

		// value

		/// <summary>
		/// Gets the length of this attribute value, in bytes.
		/// </summary>
		protected override int GetValueLength()
		{
			// This is fixed at 8 and assumes Token still holds exactly 8 bytes.
			return 8;
		}

		/// <summary>
		/// Writes this attribute value into the given buffer.
		/// </summary>
		/// <param name="buffer">The buffer into which to write the value.</param>
		/// <param name="offset">The offset into the buffer at which to start writing the value.</param>
		protected override void WriteValueTo(DataBuffer buffer, int offset)
		{
			buffer.Write(Token, offset);
		}

		/// <summary>
		/// Gets a string representation of this object.
		/// </summary>
		public override string ToString()
		{
			return string.Format("RESERVATION-TOKEN {0}", Token.ToHexString());
		}
	}
}
