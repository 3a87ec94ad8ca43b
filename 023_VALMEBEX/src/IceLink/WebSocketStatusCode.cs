namespace VALMEBEX.IceLink {
	/// <summary>
	/// Specifies a WebSocket status code.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public enum WebSocketStatusCode {
		/// <summary>
		/// Indicates normal closure.
		/// </summary>
		Normal = 1000,

		/// <summary>
		/// Indicates going away.
		/// </summary>
		GoingAway = 1001,

		/// <summary>
		/// Indicates protocol error.
		/// </summary>
		ProtocolError = 1002,

		/// <summary>
		/// Indicates invalid type.
		/// </summary>
		InvalidType = 1003,

		/// <summary>
		/// Represents an out-of-band condition indicating that no status was provided.
		/// </summary>
		NoStatus = 1005,

		/// <summary>
		/// Represents an out-of-band condition indicating that the endpoint closed abnormally.
		/// </summary>
		Abnormal = 1006,

		/// <summary>
		/// Represents an out-of-band condition indicating that incorrect data was received.
		/// </summary>
		InvalidData = 1007,

		/// <summary>
		/// Represents an out-of-band condition indicating that a policy is violated.
		/// </summary>
		PolicyViolation = 1008,

		/// <summary>
		/// Represents an out-of-band condition indicating that a message was too large.
		/// </summary>
		MessageTooLarge = 1009,

		/// <summary>
		/// Represents an out-of-band condition indicating that the client got an unexpected response.
		/// </summary>
		UnsupportedExtension = 1010,

		/// <summary>
		/// Represents an out-of-band condition indicating that an internal server error occurred.
		/// </summary>
		UnexpectedCondition = 1011,

		/// <summary>
		/// Represents an out-of-band condition indicating that a secure handshake failed.
		/// </summary>
		SecureHandshakeFailure = 1015
	}
}
