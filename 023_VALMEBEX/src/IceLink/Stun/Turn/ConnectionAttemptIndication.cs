using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Stun.Turn
{
	/// <summary>
	/// Connection Attempt indication.
	/// </summary>
	[ComVisible(true)]
	public class ConnectionAttemptIndication
		: ConnectionAttemptMessage
	{
		/// <summary>
		/// Constructs a connection attempt indication.
		/// </summary>
		public ConnectionAttemptIndication()
			: base(MessageType.Indication, GenerateTransactionId())
		{

		}
	}
}
