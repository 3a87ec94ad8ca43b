using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Stun.Turn
{
	/// <summary>
	/// Connection ID attribute as described in TURN 14.1.
	/// </summary>
	[ComVisible(true)]
	public class ConnectionIdAttribute
		: Attribute
	{
		private ConnectionIdAttribute()
		{

		}

		/// <summary>
		/// Constructs a connection ID attribute.
		/// </summary>
		/// <param name="connectionId">Connection ID.</param>
		public ConnectionIdAttribute(long connectionId)
		{
			ConnectionId = connectionId;
		}

		/// <summary>
		/// Reads a new attribute value from an existing byte array.
		/// </summary>
		/// <param name="buffer">The data buffer to read from.</param>
		/// <param name="offset">The offset into the buffer at which to start reading.</param>
		public static ConnectionIdAttribute ReadValueFrom(DataBuffer buffer, int offset)
		{
			// The value is read as 32 bits and widened to long; only the low 32 bits of
			// ConnectionId survive a write and read round trip.
			return new ConnectionIdAttribute
			{
				ConnectionId = buffer.Read32(offset)
			};
		}

		/// <summary>
		/// Gets or sets the connection ID.
		/// </summary>
        public long ConnectionId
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
				return Attribute.ConnectionIdType;
			}
		}

		// value

		/// <summary>
		/// Gets the length of this attribute value, in bytes.
		/// </summary>
		protected override int GetValueLength()
		{
			// The value is a fixed 4 bytes, matching the 32-bit read and write.
			return 4;
		}

		/// <summary>
		/// Writes this attribute value into the given buffer.
		/// </summary>
		/// <param name="buffer">The buffer into which to write the value.</param>
		/// <param name="offset">The offset into the buffer at which to start writing the value.</param>
		protected override void WriteValueTo(DataBuffer buffer, int offset)
		{
			// A ConnectionId that does not fit in 32 bits cannot be represented in the 4 bytes
			// written here.
			buffer.Write32(ConnectionId, offset);
		}

		/// <summary>
		/// Gets a string representation of this object.
		/// </summary>
		public override string ToString()
		{
			return string.Format("CONNECTION-ID {0}", ConnectionId.ToString());
		}
	}
}
