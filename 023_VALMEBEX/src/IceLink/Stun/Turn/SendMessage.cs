using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Stun.Turn
{
	/// <summary>
	/// Send message.
	/// </summary>
	[ComVisible(true)]
	public abstract class SendMessage
		: Message
	{
		/// <summary>
		/// Gets the method.
		/// </summary>
		public override int Method
		{
			get
			{
				// This method value is shared by every message type derived from this class.
				return Message.SendMethod;
			}
		}

		/// <summary>
		/// Constructs a send message.
		/// </summary>
		/// <param name="messageType">The message type.</param>
		/// <param name="transactionId">The transaction id.</param>
		public SendMessage(MessageType messageType, DataBuffer transactionId)
			: base(messageType, transactionId)
		{
		}
	}
}
