namespace VALMEBEX.IceLink.Sdp {
	/// <summary>
	/// Represents a group semantics token.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public enum GroupSemanticsType {
		/// <summary>
		/// Specifies LS (lip synchronization).
		/// </summary>	
		LipSynchronization = 1,
		
		/// <summary>
		/// Specifies FID (flow identification).
		/// </summary>
		FlowIdentification = 2,
		
		/// <summary>
		/// Specifies BUNDLE.
		/// </summary>
		Bundling = 3,
		
		/// <summary>
		/// Specifies an unknown or unset group semantics token.
		/// </summary>
		Unknown = 4
	}
}
