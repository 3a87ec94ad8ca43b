namespace VALMEBEX.IceLink {
	/// <summary>
	/// Specifies the Trickle ICE policy.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public enum TrickleIcePolicy {
		/// <summary>
		/// Specifies that Trickle ICE is not supported.
		/// </summary>
		NotSupported = 1,
		
		/// <summary>
		/// Specifies that Full Trickle is supported (remote candidates are handled independently of offers and answers).
		/// </summary>
		FullTrickle = 2,
		
		/// <summary>
		/// Specifies that Half Trickle is supported.
		/// </summary>
		HalfTrickle = 3
	}
}
