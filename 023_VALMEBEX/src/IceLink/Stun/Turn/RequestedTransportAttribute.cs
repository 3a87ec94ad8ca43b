using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Stun.Turn
{
	/// <summary>
	/// REQUESTED-TRANSPORT attribute as described in TURN 14.3.
	/// </summary>
	[ComVisible(true)]
	public class RequestedTransportAttribute
		: Attribute
	{
		/// <summary>
		/// Constructs a REQUESTED-TRANSPORT attribute.
		/// </summary>
		/// <param name="protocol">Protocol.</param>
		public RequestedTransportAttribute(int protocol)
		{
			Protocol = protocol;
		}

		/// <summary>
		/// Reads a new attribute value from an existing byte array.
		/// </summary>
		/// <param name="buffer">The buffer to read from.</param>
		/// <param name="offset">The offset into the buffer at which to start reading.</param>
		public static RequestedTransportAttribute ReadValueFrom(DataBuffer buffer, int offset)
		{
			// Only the first byte holds the protocol number; the reserved 3 bytes are ignored.
			return new RequestedTransportAttribute(buffer.Read8(offset));
		}

		/// <summary>
		/// Gets or sets protocol.
		/// </summary>
		public int Protocol
		{
			get; set;
		}

		/// <summary>
		/// Gets UDP protocol.
		/// </summary>
		public static int UdpProtocol
		{
			get
			{
				return _UdpProtocol;
			}
		}
		/// <summary>
		/// 17 is the IP protocol number for UDP.
		/// </summary>
		private static int _UdpProtocol = 17;

		/// <summary>
		/// Gets TCP protocol.
		/// </summary>
		public static int TcpProtocol
		{
			get
			{
				return _TcpProtocol;
			}
		}
		/// <summary>
		/// 6 is the IP protocol number for TCP.
		/// </summary>
		private static int _TcpProtocol = 6;

		/// <summary>
		/// Gets the type value.
		/// </summary>
		public override int TypeValue
		{
			get
			{
				return Attribute.RequestedTransportType;
			}
		}

		// value

		/// <summary>
		/// Gets the length of this attribute value, in bytes.
		/// </summary>
		protected override int GetValueLength()
		{
			// 1 byte of protocol plus 3 zero bytes gives a 4-byte value.
			return 4;
		}

		/// <summary>
		/// Writes this attribute value into the given buffer.
		/// </summary>
		/// <param name="buffer">The buffer into which to write the value.</param>
		/// <param name="offset">The offset into the buffer at which to start writing the value.</param>
		protected override void WriteValueTo(DataBuffer buffer, int offset)
		{
			// Write8 moves offset forward so that the 24-bit padding follows the protocol byte.
			buffer.Write8(Protocol, offset, out offset);
			buffer.Write24(0, offset);
		}

		/// <summary>
		/// Gets a string representation of this object.
		/// </summary>
		public override string ToString()
		{
			return string.Format("REQUESTED-TRANSPORT {0}", Protocol.ToString());
		}
	}
}
