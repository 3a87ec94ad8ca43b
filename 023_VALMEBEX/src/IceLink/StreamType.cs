namespace VALMEBEX.IceLink {
	/// <summary>
	/// Specifies a type of media stream.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public enum StreamType {
		/// <summary>
		/// Specifies an audio stream.
		/// </summary>
		Audio = 1,

		/// <summary>
		/// Specifies a video stream.
		/// </summary>
		Video = 2,

		/// <summary>
		/// Specifies an application stream.
		/// </summary>
		Application = 3,

		/// <summary>
		/// Specifies a message stream.
		/// </summary>
		Message = 4,

		/// <summary>
		/// Specifies a text stream.
		/// </summary>
		Text = 5
	}
}
