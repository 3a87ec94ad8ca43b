namespace VALMEBEX.IceLink.Ice {
	/// <summary>
	/// Specifies a local relayed candidate candidate's state.
	/// </summary>
	internal enum LocalRelayedCandidateState {
		/// <summary>
		/// No state precedes Allocated; zero-valued fields match none of these members.
		/// </summary>
		Allocated = 1,
		
		Refreshing = 2,
		
		Closing = 3,
		
		Closed = 4,
		
		Failed = 5
	}
}
