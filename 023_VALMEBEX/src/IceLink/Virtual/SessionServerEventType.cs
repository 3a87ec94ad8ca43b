namespace VALMEBEX.IceLink.Virtual {
	/// <summary>
	/// Represents the type of a session server event.
	/// </summary>
	internal enum SessionServerEventType {
		/// <summary>
		/// Starts at 1; a zero-valued event type matches neither member.
		/// </summary>
		AddedClient = 1,
		
		RemovedClient = 2
	}
}
