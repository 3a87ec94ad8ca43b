namespace VALMEBEX.IceLink.Sdp.Ice {
	/// <summary>
	/// Specifies the type of an ICE option tag attribute.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public enum OptionTagType {
		/// <summary>
		/// Specifies an unknown option tag type.
		/// </summary>
		Unknown = 1,

		/// <summary>
		/// Specifies a trickle option tag type.
		/// </summary>
		Trickle = 2
	}
}
