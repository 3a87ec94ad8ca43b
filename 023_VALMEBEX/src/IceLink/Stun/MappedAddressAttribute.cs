using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Stun
{
	/// <summary>
	/// Represents a MAPPED-ADDRESS attribute.
	/// </summary>
	[ComVisible(true)]
	public class MappedAddressAttribute : Attribute
	{
		/// <summary>
		/// Gets or sets the IP address of the mapped address.
		/// </summary>
		public string IPAddress
		{
			get;
			set;
		}

		/// <summary>
		/// Gets or sets the port of the mapped address.
		/// </summary>
		public int Port
		{
			get;
			set;
		}

		/// <summary>
		/// Gets the type value of this STUN attribute.
		/// </summary>
		public override int TypeValue
		{
			get
			{
				return Attribute.MappedAddressType;
			}
		}

		/// <summary>
		/// Used only by ReadValueFrom, so parsed addresses skip SanitizeIPAddress.
		/// </summary>
		private MappedAddressAttribute() { }

		/// <summary>
		/// Creates a new instance of the <see cref="VALMEBEX.IceLink.Stun.MappedAddressAttribute"/> class.
		/// </summary>
		/// <param name="ipAddress">The IP address.</param>
		/// <param name="port">The port.</param>
		public MappedAddressAttribute(string ipAddress, int port)
		{
			IPAddress = TransportAddress.SanitizeIPAddress(ipAddress);
			Port = port;
		}

		public static MappedAddressAttribute ReadValueFrom(DataBuffer buffer, int offset)
		{
			// The family byte follows one reserved byte. An unrecognised family makes the method
			// return null rather than throw.
			var family = ReadAddressType(buffer, offset + 1);
			if(family == AddressType.None)
			{
				return null;
			}

			return new MappedAddressAttribute()
			{
				Port = ReadPort(buffer, offset + 2),
				IPAddress = ReadIPAddress(buffer, offset + 4, family)
			};
		}

		/// <summary>
		/// Gets the length required to serialize the value.
		/// </summary>
		/// <returns>Returns the length required to serialize the value.</returns>
		protected override int GetValueLength()
		{
			// IPv4 needs 4 header bytes plus a 4-byte address, which is 8. Everything else is
			// sized as IPv6: 4 plus 16, which is 20.
			if(LocalNetwork.GetAddressType(IPAddress) == AddressType.IPv4)
			{
				return 8;
			}
			else
			{
				return 20;
			}
		}

		/// <summary>
		/// Writes the value to a data buffer.
		/// </summary>
		/// <param name="buffer">The data buffer.</param>
		/// <param name="offset">The offset at which to write.</param>
		protected override void WriteValueTo(DataBuffer buffer, int offset)
		{
			var family = LocalNetwork.GetAddressType(IPAddress);

			// Writes are at fixed offsets, not chained, so the layout must stay in step with
			// ReadValueFrom and GetValueLength.
			buffer.Write8(0, offset); // RFU
			WriteAddressType(buffer, offset + 1, family);
			WritePort(buffer, offset + 2, Port);
			WriteIPAddress(buffer, offset + 4, family, IPAddress);
		}

		/// <summary>
		/// Returns the string representation of this object.
		/// </summary>
		/// <returns>Returns the string representation of this object.</returns>
		public override string ToString()
		{
			return string.Format("MAPPED-ADDRESS {0}:{1}", IPAddress, Port.ToString());
		}
	}
}
