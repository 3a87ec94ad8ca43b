using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Stun.Turn
{
	/// <summary>
	/// Refresh message.
	/// </summary>
	[ComVisible(true)]
	public abstract class RefreshMessage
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
				return Message.RefreshMethod;
			}
		}

		/// <summary>
		/// Constructs a refresh message.
		/// </summary>
		/// <param name="messageType">The message type.</param>
		/// <param name="transactionId">The transaction id.</param>
		public RefreshMessage(MessageType messageType, DataBuffer transactionId)
			: base(messageType, transactionId)
		{
		}
	}

	/// <summary>
	/// Refresh request.
	/// </summary>
	[ComVisible(true)]
	public class RefreshRequest
		: RefreshMessage
	{
		/// <summary>
		/// Constructs a refresh request.
		/// </summary>
		public RefreshRequest()
			: base(MessageType.Request, GenerateTransactionId())
		{

		}
	}

	/// <summary>
	/// Refresh response.
	/// </summary>
	[ComVisible(true)]
	public class RefreshResponse
		: RefreshMessage
	{
		/// <summary>
		/// Constructs a refresh response.
		/// </summary>
		/// <param name="transactionId">The transaction id.</param>
		/// <param name="success">Success.</param>
		public RefreshResponse(DataBuffer transactionId, bool success)
			: base(success ? MessageType.SuccessResponse : MessageType.ErrorResponse, transactionId)
		{

		}
	}
}
