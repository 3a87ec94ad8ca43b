using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Stun.Turn
{
	/// <summary>
	/// Connection Attempt message.
	/// </summary>
	[ComVisible(true)]
	public abstract class ConnectionAttemptMessage
		: Message
	{
		/// <summary>
		/// Gets the method.
		/// </summary>
		public override int Method
		{
			// This method value is shared by every message type derived from this class.
			get
			{
				return Message.ConnectionAttemptMethod;
			}
		}

		/// <summary>
		/// Constructs a connection attempt message.
		/// </summary>
		/// <param name="messageType">The message type.</param>
		/// <param name="transactionId">The transaction id.</param>
		public ConnectionAttemptMessage(MessageType messageType, DataBuffer transactionId)
			: base(messageType, transactionId)
		{
		}
	}
}
