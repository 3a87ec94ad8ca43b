namespace VALMEBEX.IceLink {
	/// <summary>
	/// Specifies a TURN authentication operation.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public enum TurnAuthOperation {
		/// <summary>
		/// Specifies an allocate operation.
		/// </summary>
		Allocate = 1,
		
		/// <summary>
		/// Specifies a create permissions operation.
		/// </summary>
		CreatePermission = 2,
		
		/// <summary>
		/// Specifies a refresh operation.
		/// </summary>
		Refresh = 3,
		
		/// <summary>
		/// Specifies a channel bind operation.
		/// </summary>
		ChannelBind = 4
	}
}
