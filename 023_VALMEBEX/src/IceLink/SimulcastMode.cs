namespace VALMEBEX.IceLink {
	/// <summary>
	/// Specifies the simulcast mode.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public enum SimulcastMode {
		/// <summary>
		/// Specifies that simulcast is disabled.
		/// </summary>
		Disabled = 1,

		/// <summary>
		/// Specifies synchronization source simulcast.
		/// </summary>
		SynchronizationSource = 2,

		/// <summary>
		/// Specifies RID simulcast.
		/// </summary>
		RtpStreamId = 3
	}
}
