namespace VALMEBEX.IceLink {
	/// <summary>
	/// Specifies the type of a session description.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public enum SessionDescriptionType {
		/// <summary>
		/// Specifies a local or remote offer.
		/// </summary>
		Offer = 1,

		/// <summary>
		/// Specifies a local or remote answer.
		/// </summary>
		Answer = 2
	}
}
