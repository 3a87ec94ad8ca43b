namespace VALMEBEX.IceLink.Sdp {
	/// <summary>
	/// Represents the various categories of attributes.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public enum AttributeCategory {
		/// <summary>
		/// Specifies that derived attributes have no category.
		/// </summary>
		Normal = 1,

		/// <summary>
		/// Specifies that derived attributes have caution semantics.
		/// </summary>
		Caution = 2,

		/// <summary>
		/// Specifies that derived attributes have identical semantics.
		/// </summary>
		Identical = 3,

		/// <summary>
		/// Specifies that derived attributes have sum semantics.
		/// </summary>
		Sum = 4,

		/// <summary>
		/// Specifies that derived attributes have transport semantics.
		/// </summary>
		Transport = 5,

		/// <summary>
		/// Specifies that derived attributes have inherit semantics.
		/// </summary>
		Inherit = 6,

		/// <summary>
		/// Specifies that derived attributes have identical-per-PT semantics.
		/// </summary>
		IdenticalPerPT = 7,

		/// <summary>
		/// Specifies that derived attributes have special semantics.
		/// </summary>
		Special = 8
	}
}
