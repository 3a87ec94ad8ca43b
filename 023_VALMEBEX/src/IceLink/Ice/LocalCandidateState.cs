namespace VALMEBEX.IceLink.Ice {
	/// <summary>
	/// Specifies a local candidate's state.
	/// </summary>
	internal enum LocalCandidateState {
		/// <summary>
		/// Ready is 1, so a zero value never denotes a usable candidate.
		/// </summary>
		Ready = 1,

		Closed = 2,

		Failed = 3
	}
}
