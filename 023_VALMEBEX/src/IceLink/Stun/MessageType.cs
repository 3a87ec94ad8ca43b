namespace VALMEBEX.IceLink.Stun {
	/// <summary>
	/// Specifies a STUN message type.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public enum MessageType {
		/// <summary>
		/// Specifies a request message type.
		/// </summary>
		Request = 1,
		
		/// <summary>
		/// Specifies an indication message type.
		/// </summary>
		Indication = 2,
		
		/// <summary>
		/// Specifies a success response message type.
		/// </summary>
		SuccessResponse = 3,
		
		/// <summary>
		/// Specifies an error response message type.
		/// </summary>
		ErrorResponse = 4
	}
}
