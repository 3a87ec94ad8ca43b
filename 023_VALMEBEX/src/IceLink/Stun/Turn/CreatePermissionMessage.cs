using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Stun.Turn
{
	/// <summary>
	/// Create Permission message.
	/// </summary>
	[ComVisible(true)]
	public abstract class CreatePermissionMessage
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
				return Message.CreatePermissionMethod;
			}
		}

		/// <summary>
		/// Constructs a create permission message.
		/// </summary>
		/// <param name="messageType">The message type.</param>
		/// <param name="transactionId">The transaction id.</param>
		public CreatePermissionMessage(MessageType messageType, DataBuffer transactionId)
			: base(messageType, transactionId)
		{
		}
	}

	/// <summary>
	/// Create Permission request.
	/// </summary>
	[ComVisible(true)]
	public class CreatePermissionRequest
		: CreatePermissionMessage
	{
		/// <summary>
		/// Constructs a create permission request.
		/// </summary>
		public CreatePermissionRequest()
			: base(MessageType.Request, GenerateTransactionId())
		{

		}
	}

	/// <summary>
	/// Create Permission response.
	/// </summary>
	[ComVisible(true)]
	public class CreatePermissionResponse
		: CreatePermissionMessage
	{
		/// <summary>
		/// Constructs a create permission response.
		/// </summary>
		/// <param name="transactionId">The transaction id.</param>
		/// <param name="success">Success.</param>
		public CreatePermissionResponse(DataBuffer transactionId, bool success)
			: base(success ? MessageType.SuccessResponse : MessageType.ErrorResponse, transactionId)
		{

		}
	}
}
