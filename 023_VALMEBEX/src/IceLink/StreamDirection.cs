namespace VALMEBEX.IceLink {
	/// <summary>
	/// Specifies the direction of a media stream.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public enum StreamDirection {
		/// <summary>
		/// Specifies a sendrecv direction.
		/// </summary>
		SendReceive = 1,

		/// <summary>
		/// Specifies a sendonly direction.
		/// </summary>
		SendOnly = 2,

		/// <summary>
		/// Specifies a recvonly direction.
		/// </summary>
		ReceiveOnly = 3,

		/// <summary>
		/// Specifies an inactive direction.
		/// </summary>
		Inactive = 4,

		/// <summary>
		/// Specifies that the direction is unset.
		/// </summary>
		Unset = 5
	};
}
