namespace VALMEBEX.IceLink.Rtp {
	/// <summary>
	/// Specifies a header extension form.
	/// </summary>
	internal enum HeaderExtensionForm {
		/// <summary>
		/// One-byte form allows ids 1 to 14; two-byte allows larger ids and lengths.
		/// </summary>
		OneByte = 1,
		TwoByte = 2
	};
}
