using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Stun.Turn
{
	/// <summary>
	/// Send indication.
	/// </summary>
	[ComVisible(true)]
	public class SendIndication
		: SendMessage
	{
		/// <summary>
		/// Constructs a send indication.
		/// </summary>
		public SendIndication()
			: base(MessageType.Indication, GenerateTransactionId())
		{

		}
	}
}
