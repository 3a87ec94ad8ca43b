using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// The version of the DTLS protocol.
	/// </summary>
	[ComVisible(true)]
	public enum DtlsProtocolVersion
	{
		/// <summary>
		/// DTLS 1.0.
		/// </summary>
		Dtls10 = 1,

		/// <summary>
		/// DTLS 1.2.
		/// </summary>
		Dtls12 = 2
	}
}
