using System;

namespace VALMEBEX.IceLink.Sdp
{
	/// <summary>
	/// Address type values.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public static class AddressType
	{
		/// <summary>
		/// Gets the IP4 type.
		/// </summary>
		/// <value>The type.</value>
		public static string IP4
		{
			get { return "IP4"; }
		}

		/// <summary>
		/// Gets the IP6 type.
		/// </summary>
		/// <value>The type.</value>
		public static string IP6
		{
			get { return "IP6"; }
		}

		/// <summary>
		/// Gets the address type for the supplied address.
		/// </summary>
		/// <value>The address type.</value>
		/// <param name="ipAddress">The IP address.</param>
		public static string GetAddressTypeForAddress(string ipAddress)
		{
			// Maps the library's IP version to the SDP spelling "IP4" or "IP6"; any other type
			// throws.
			var type = LocalNetwork.GetAddressType(ipAddress);
			switch (type)
			{
				case VALMEBEX.IceLink.AddressType.IPv4: return AddressType.IP4;
				case VALMEBEX.IceLink.AddressType.IPv6: return AddressType.IP6;
				default: throw new Exception("Only IPv4 and IPv6 addresses are supported by SDP.");
			}
		}
	}
}
