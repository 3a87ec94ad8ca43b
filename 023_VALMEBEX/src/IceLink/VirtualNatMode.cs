namespace VALMEBEX.IceLink {
	/// <summary>
	/// Specifies a virtual NAT mode for symmetric testing.
	/// </summary>
	internal enum VirtualNatMode {
		/// <summary>
		/// Specifies a full-cone NAT mode.
		/// </summary>
		FullCone = 1,
		
		/// <summary>
		/// Specifies an address-restricted cone NAT mode.
		/// </summary>
		AddressRestrictedCone = 2,

		/// <summary>
		/// Specifies a port-restricted cone NAT mode.
		/// </summary>
		PortRestrictedCone = 3,

		/// <summary>
		/// Specifies a symmetric NAT mode.
		/// </summary>
		Symmetric = 4
	}
}
