using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// The role of a DTLS agent.
	/// </summary>
	[ComVisible(true)]
	public enum DtlsRole
	{
		/// <summary>
		/// Automatically determine the role based on a ICE controlling/controlled role. If more than one
		/// transport/agent is involved in the media channel, server role is used when any transport/agent
		/// is controlling.
		/// </summary>
		Auto = 1,

		/// <summary>
		/// Client role.
		/// </summary>
		Client = 2,

		/// <summary>
		/// Server role.
		/// </summary>
		Server = 3
	}
}
