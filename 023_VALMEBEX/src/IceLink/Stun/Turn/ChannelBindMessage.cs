using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Stun.Turn
{
	/// <summary>
	/// Channel Bind message.
	/// </summary>
	[ComVisible(true)]
	public abstract class ChannelBindMessage
		: Message
	{
		/// <summary>
		/// Gets the method.
		/// </summary>
		public override int Method
		{
			// Requests, responses and errors all share this method and differ only by MessageType.
			get
			{
				return Message.ChannelBindMethod;
			}
		}

		/// <summary>
		/// Constructs a channel bind message.
		/// </summary>
		/// <param name="messageType">The message type.</param>
		/// <param name="transactionId">The transaction id.</param>
		public ChannelBindMessage(MessageType messageType, DataBuffer transactionId)
			: base(messageType, transactionId)
		{
		}
	}

	/// <summary>
	/// Channel Bind request.
	/// </summary>
	[ComVisible(true)]
	public class ChannelBindRequest
		: ChannelBindMessage
	{
		/// <summary>
		/// Constructs a channel bind request.
		/// </summary>
		public ChannelBindRequest()
			: base(MessageType.Request, GenerateTransactionId())
		{

		}
	}

	/// <summary>
	/// Channel Bind response.
	/// </summary>
	[ComVisible(true)]
	public class ChannelBindResponse
		: ChannelBindMessage
	{
		/// <summary>
		/// Constructs a channel bind response.
		/// </summary>
		/// <param name="transactionId">The transaction id.</param>
		/// <param name="success">Success.</param>
		public ChannelBindResponse(DataBuffer transactionId, bool success)
			: base(success ? MessageType.SuccessResponse : MessageType.ErrorResponse, transactionId)
		{

		}
	}
}
