using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Stun.Turn
{
	/// <summary>
	/// XOR-PEER-ADDRESS attribute as described in TURN 14.4.
	/// </summary>
	[ComVisible(true)]
	public class XorPeerAddressAttribute
		: Attribute
	{
		private XorPeerAddressAttribute()
		{
			 
		}

		/// <summary>
		/// Creates a new attribute.
		/// </summary>
		/// <param name="ipAddress">The IP address to include in the attribute.</param>
		/// <param name="port">The port to include in the attribute.</param>
		/// <param name="transactionId">The transaction id.</param>
		public XorPeerAddressAttribute(string ipAddress, int port, DataBuffer transactionId)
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
		public static XorPeerAddressAttribute ReadValueFrom(DataBuffer buffer, int offset, DataBuffer transactionId)
		{
			// After one reserved byte come the family at +1, the XORed port at +2 and the XORed
			// address at +4.
			var addressType = Attribute.ReadAddressType(buffer, offset + 1);
			if (addressType == AddressType.None)
			{
				// An unrecognised family yields null, so callers must check the result.
				return null;
			}

			return new XorPeerAddressAttribute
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
				return Attribute.XorPeerAddressType;
			}
		}

		// value

		/// <summary>
		/// Gets the length of this attribute value, in bytes.
		/// </summary>
		protected override int GetValueLength()
		{
			// 4 header bytes plus a 4-byte IPv4 address gives 8; otherwise 4 + 16 = 20 for a
			// 16-byte address.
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
			// The family is derived again here and must agree with GetValueLength, or the written
			// bytes will not fill the declared length.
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
			return string.Format("XOR-PEER-ADDRESS {0}:{1}", IPAddress, Port.ToString());
		}
    }
}
