using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Stun.Turn
{
	/// <summary>
	/// ConnectionBind message.
	/// </summary>
	[ComVisible(true)]
	public abstract class ConnectionBindMessage
		: Message
	{
		/// <summary>
		/// Gets the method.
		/// </summary>
		public override int Method
		{
			// Requests, responses and errors share this method and differ only by MessageType.
			get
			{
				return Message.ConnectionBindMethod;
			}
		}

		/// <summary>
		/// Constructs a connection bind message.
		/// </summary>
		/// <param name="messageType">The message type.</param>
		/// <param name="transactionId">The transaction id.</param>
		public ConnectionBindMessage(MessageType messageType, DataBuffer transactionId)
			: base(messageType, transactionId)
		{
		}
	}

	/// <summary>
	/// ConnectionBind request.
	/// </summary>
	[ComVisible(true)]
	public class ConnectionBindRequest
		: ConnectionBindMessage
	{
		/// <summary>
		/// Constructs a connection bind request.
		/// </summary>
		public ConnectionBindRequest()
			: base(MessageType.Request, GenerateTransactionId())
		{

		}
	}

	/// <summary>
	/// ConnectionBind response.
	/// </summary>
	[ComVisible(true)]
	public class ConnectionBindResponse
		: ConnectionBindMessage
	{
		/// <summary>
		/// Constructs a connection bind response.
		/// </summary>
		/// <param name="transactionId">The transaction id.</param>
		/// <param name="success">Success.</param>
		public ConnectionBindResponse(DataBuffer transactionId, bool success)
			: base(success ? MessageType.SuccessResponse : MessageType.ErrorResponse, transactionId)
		{

		}
	}
}
