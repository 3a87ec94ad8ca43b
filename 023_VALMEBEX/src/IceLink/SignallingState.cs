namespace VALMEBEX.IceLink {
	/// <summary>
	/// Specifies the state of a signaling ritual.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public enum SignallingState {
		/// <summary>
		/// Specifies a new signalling ritual.
		/// </summary>
		New = 1,

		/// <summary>
		/// Specifies that we are waiting on a remote answer.
		/// </summary>
		HaveLocalOffer = 2,

		/// <summary>
		/// Specifies that we are waiting on a local answer.
		/// </summary>
		HaveRemoteOffer = 3,

		/// <summary>
		/// Specifies a completed signalling ritual.
		/// </summary>
		Stable = 4
	}
}
