namespace VALMEBEX.IceLink.Sdp {
	/// <summary>
	/// Represents a media-stream ID-semantic token.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public enum MediaStreamIdSemanticToken {
		/// <summary>
		/// Specifies a value of "msid-semantic".
		/// </summary>
		Wms = 1
	}
}
