namespace VALMEBEX.IceLink {
	/// <summary>
	/// Specifies the SDES algorithm to use for media/signalling security.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public enum SdesPolicy {
		/// <summary>
		/// Specifies that SDES is negotiated.
		/// </summary>
		Negotiated = 2,

		/// <summary>
		/// Specifies that SDES is always disabled.
		/// </summary>
		Disabled = 3
	}
}
