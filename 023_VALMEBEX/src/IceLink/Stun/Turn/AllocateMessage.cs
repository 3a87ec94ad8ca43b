using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Stun.Turn
{
	/// <summary>
	/// Allocate message.
	/// </summary>
	[ComVisible(true)]
	public abstract class AllocateMessage
		: Message
	{
		/// <summary>
		/// Gets the method.
		/// </summary>
		public override int Method
		{
			// Every request, response and error in this family shares one method value and is told
			// apart only by MessageType.
			get
			{
				return Message.AllocateMethod;
			}
		}

		/// <summary>
		/// Constructs an allocate message.
		/// </summary>
		/// <param name="messageType">The message type.</param>
		/// <param name="transactionId">The transaction id.</param>
		public AllocateMessage(MessageType messageType, DataBuffer transactionId)
			: base(messageType, transactionId)
		{
		}
	}

	/// <summary>
	/// Allocate request.
	/// </summary>
	[ComVisible(true)]
	public class AllocateRequest
		: AllocateMessage
	{
		/// <summary>
		/// Constructs an allocate request.
		/// </summary>
		public AllocateRequest()
			: base(MessageType.Request, GenerateTransactionId())
		{

		}
	}

	/// <summary>
	/// Allocate response.
	/// </summary>
	[ComVisible(true)]
	public class AllocateResponse
		: AllocateMessage
	{
		/// <summary>
		/// Constructs an allocate response.
		/// </summary>
		/// <param name="transactionId">The transaction id.</param>
		/// <param name="success">Success.</param>
		public AllocateResponse(DataBuffer transactionId, bool success)
			: base(success ? MessageType.SuccessResponse : MessageType.ErrorResponse, transactionId)
		{

		}
	}
}
