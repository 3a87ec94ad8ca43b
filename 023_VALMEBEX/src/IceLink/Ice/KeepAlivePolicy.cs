namespace VALMEBEX.IceLink.Ice {
	/// <summary>
	/// Defines the keep-alive timer selectors types when one of them is in the
	/// connected state.
	/// </summary>
	internal enum KeepAlivePolicy {
		/// <summary>
		/// Specifies that the keep-alives timer should always be started regardless
		/// of stream states.
		/// </summary>
		All = 1,
		
		/// <summary>
		/// Specifies that the keep-alive timer should only be started on "dialing"
		/// stream states.
		/// </summary>
		ActiveOnly = 2
	}
}
