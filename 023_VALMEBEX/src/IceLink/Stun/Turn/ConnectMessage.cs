using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Stun.Turn
{
	/// <summary>
	/// Connect message.
	/// </summary>
	[ComVisible(true)]
	public abstract class ConnectMessage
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
				return Message.ConnectMethod;
			}
		}

		/// <summary>
		/// Constructs a connect message.
		/// </summary>
		/// <param name="messageType">The message type.</param>
		/// <param name="transactionId">The transaction id.</param>
		public ConnectMessage(MessageType messageType, DataBuffer transactionId)
			: base(messageType, transactionId)
		{
		}
	}

	/// <summary>
	/// Connect request.
	/// </summary>
	[ComVisible(true)]
	public class ConnectRequest
		: ConnectMessage
	{
		/// <summary>
		/// Constructs a connect request.
		/// </summary>
		public ConnectRequest()
			: base(MessageType.Request, GenerateTransactionId())
		{

		}
	}

	/// <summary>
	/// Connect response.
	/// </summary>
	[ComVisible(true)]
	public class ConnectResponse
		: ConnectMessage
	{
		/// <summary>
		/// Constructs a connect response.
		/// </summary>
		/// <param name="transactionId">The transaction id.</param>
		/// <param name="success">Success.</param>
		public ConnectResponse(DataBuffer transactionId, bool success)
			: base(success ? MessageType.SuccessResponse : MessageType.ErrorResponse, transactionId)
		{

		}
	}
}
