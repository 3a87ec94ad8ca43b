using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Stun.Turn
{
	/// <summary>
	/// Data message.
	/// </summary>
	[ComVisible(true)]
	public abstract class DataMessage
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
				return Message.DataMethod;
			}
		}

		/// <summary>
		/// Constructs a data message.
		/// </summary>
		/// <param name="messageType">The message type.</param>
		/// <param name="transactionId">The transaction id.</param>
		public DataMessage(MessageType messageType, DataBuffer transactionId)
			: base(messageType, transactionId)
		{

		}
	}
}
