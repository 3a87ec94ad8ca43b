using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Stun.Turn
{
	/// <summary>
	/// XOR-RELAYED-ADDRESS attribute as described in TURN 14.5.
	/// </summary>
	[ComVisible(true)]
	public class XorRelayedAddressAttribute
		: Attribute
	{
		private XorRelayedAddressAttribute()
		{
			 
		}

		/// <summary>
		/// Creates a new attribute.
		/// </summary>
		/// <param name="ipAddress">The IP address to include in the attribute.</param>
		/// <param name="port">The port to include in the attribute.</param>
		/// <param name="transactionId">The transaction id.</param>
		public XorRelayedAddressAttribute(string ipAddress, int port, DataBuffer transactionId)
		{
			// Only the constructor sanitizes the address; values decoded or set later are stored
			// as they are.
			IPAddress = TransportAddress.SanitizeIPAddress(ipAddress);
			Port = port;
			TransactionId = transactionId;
		}

		/// <summary>
		/// Reads a new attribute value from an existing byte array.
		/// </summary>
		/// <param name="buffer">The data buffer to read from.</param>
		/// <param name="offset">The offset into the buffer at which to start reading.</param>
		/// <param name="transactionId">The transaction id.</param>
		public static XorRelayedAddressAttribute ReadValueFrom(DataBuffer buffer, int offset, DataBuffer transactionId)
		{
			// The reserved byte comes first, then the family at +1, the XORed port at +2 and the
			// address at +4.
			var addressType = Attribute.ReadAddressType(buffer, offset + 1);
			if (addressType == AddressType.None)
			{
				// An unrecognised family yields null, so callers must check the result.
				return null;
			}

			return new XorRelayedAddressAttribute
			{
				TransactionId = transactionId,
				Port = Attribute.ReadXorPort(buffer, offset + 2, transactionId),
				IPAddress = Attribute.ReadXorIPAddress(buffer, offset + 4, addressType, transactionId)
			};
		}

		/// <summary>
		/// Gets or sets an IP address.
		/// </summary>
		public string IPAddress
		{
			get; set;
		}

		/// <summary>
		/// Gets or sets a port.
		/// </summary>
		public int Port
		{
			get; set;
		}

		/// <summary>
		/// Gets or sets the transaction id.
		/// </summary>
		public DataBuffer TransactionId
		{
			get; private set;
		}

		/// <summary>
		/// Gets the type value.
		/// </summary>
		public override int TypeValue
		{
			get
			{
				return Attribute.XorRelayedAddressType;
			}
		}

		// value

		/// <summary>
		/// Gets the length of this attribute value, in bytes.
		/// </summary>
		protected override int GetValueLength()
		{
			// 8 for IPv4 (4 header bytes plus 4 address bytes); any other family gets 20 (4 + 16).
			if (LocalNetwork.GetAddressType(IPAddress) == AddressType.IPv4)
			{
				return 8;
			}
			else
			{
				return 20;
			}
		}

		/// <summary>
		/// Writes this attribute value into the given buffer.
		/// </summary>
		/// <param name="buffer">The buffer into which to write the value.</param>
		/// <param name="offset">The offset into the buffer at which to start writing the value.</param>
		protected override void WriteValueTo(DataBuffer buffer, int offset)
		{
			// The family is derived again here and must agree with GetValueLength, or the buffer
			// length will be wrong.
			var addressType = LocalNetwork.GetAddressType(IPAddress);
			buffer.Write8(0, offset);
			Attribute.WriteAddressType(buffer, offset + 1, addressType);
			Attribute.WriteXorPort(buffer, offset + 2, Port, TransactionId);
			Attribute.WriteXorIPAddress(buffer, offset + 4, addressType, IPAddress, TransactionId);
		}

		/// <summary>
		/// Gets a string representation of this object.
		/// </summary>
		public override string ToString()
		{
			return string.Format("XOR-RELAYED-ADDRESS {0}:{1}", IPAddress, Port.ToString());
		}
	}
}
