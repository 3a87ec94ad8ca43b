using System;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// One usable local address with the interface details needed to rank or match it.
	/// </summary>
	internal class LocalAddress
	{
        /// <summary>
        /// IP Address.
        /// </summary>
        public string IPAddress { get; set; }

		/// <summary>
		/// Network mask.
		/// </summary>
		public string Mask { get; set; }

		/// <summary>
		/// Adapter speed. Not guaranteed to be accurate.
		/// </summary>
		public long AdapterSpeed { get; set; }

		/// <summary>
		/// Network type.
		/// </summary>
		public NetworkType NetworkType { get; set; }

		/// <summary>
		/// Initializes a new instance of the <see cref="LocalAddress" /> class.
		/// </summary>
		/// <param name="ipAddress">The IP address.</param>
		/// <param name="mask">The mask.</param>
		public LocalAddress(string ipAddress, string mask, long adapterSpeed, NetworkType networkType)
		{
			IPAddress = TransportAddress.SanitizeIPAddress(ipAddress);
			// The mask can be null when the platform gives none, and it goes through the same
			// sanitizing as the address.
			Mask = TransportAddress.SanitizeIPAddress(mask);
			AdapterSpeed = adapterSpeed;
			NetworkType = networkType;
		}

		/// <summary>
		/// Returns a <see cref="System.String" /> that represents this instance.
		/// </summary>
		/// <returns>
		/// A <see cref="System.String" /> that represents this instance.
		/// </returns>
		public override string ToString()
		{
			return IPAddress;
		}

		/// <summary>
		/// Determines if the address is local via the mask.
		/// </summary>
		public bool IsLocalAddress(string address)
		{
			// Tells whether the given address falls in the same subnet as this one, using the
			// stored mask.
			return TransportAddress.CheckMask(IPAddress, address, Mask);
		}
	}
}
