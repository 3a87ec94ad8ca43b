using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Stun
{
	/// <summary>
	/// XOR-MAPPED-ADDRESS attribute as described in RFC 3489bis 14.2.
	/// </summary>
	[ComVisible(true)]
	public class XorMappedAddressAttribute
		: Attribute
	{
		private XorMappedAddressAttribute()
		{
			 
		}

		/// <summary>
		/// Creates a new attribute.
		/// </summary>
		/// <param name="ipAddress">The IP address to include in the attribute.</param>
		/// <param name="port">The port to include in the attribute.</param>
		/// <param name="transactionId">The transaction id.</param>
		public XorMappedAddressAttribute(string ipAddress, int port, DataBuffer transactionId)
		{
			// Only the constructor sanitizes the address; values set through the property or
			// decoded by ReadValueFrom are stored as they are.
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
		public static XorMappedAddressAttribute ReadValueFrom(DataBuffer buffer, int offset, DataBuffer transactionId)
		{
			// The value begins with one reserved byte, so the family is at +1, the port at +2 and
			// the address at +4.
			var addressType = Attribute.ReadAddressType(buffer, offset + 1);
			if (addressType == AddressType.None)
			{
				// An unrecognised family yields null rather than an attribute, so callers must
				// handle a null result.
				return null;
			}

			return new XorMappedAddressAttribute
			{
				TransactionId = transactionId,
				Port = Attribute.ReadXorPort(buffer, offset + 2, transactionId),
				IPAddress = Attribute.ReadXorIPAddress(buffer, offset + 4, addressType, transactionId),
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
				return Attribute.XorMappedAddressType;
			}
		}

		// value

		/// <summary>
		/// Gets the length of this attribute value, in bytes.
		/// </summary>
		protected override int GetValueLength()
		{
			// 4 header bytes plus a 4-byte IPv4 address gives 8; any other family is sized for a
			// 16-byte address, 4 + 16 = 20.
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
			// The family is derived again from IPAddress on every write and must agree with
			// GetValueLength's choice, or the buffer length will not match.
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
			return string.Format("XOR-MAPPED-ADDRESS {0}:{1}", IPAddress, Port.ToString());
		}
    }
}
