namespace VALMEBEX.IceLink {
	/// <summary>
	/// Specifies the receiver estimated maximum bitrate policy.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public enum RembPolicy {
		/// <summary>
		/// Specifies that receiver estimated maximum bitrate is disabled.
		/// </summary>
		Disabled = 1,

		/// <summary>
		/// Specifies that receiver estimated maximum bitrate is negotiated.
		/// </summary>
		Negotiated = 2
	}
}
