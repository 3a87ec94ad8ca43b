using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Stun.Turn
{
	/// <summary>
	/// Unsupported Transport Protocol error.
	/// </summary>
	[ComVisible(true)]
	public class UnsupportedTransportProtocolError
		: Error
	{
		/// <summary>
		/// Builds "code message" and stores the default text in Message when none was given.
		/// </summary>
		public override string GetDescription()
		{
			var result = Code.ToString();
			if (Message == null)
			{
				Message = "Server responded with 442 Unsupported Transport Protocol.";
			}
			result += " " + Message.Trim();
			return result;
		}

		/// <summary>
		/// Constructs a new 442 Unsupported Transport Protocol error.
		/// </summary>
		public UnsupportedTransportProtocolError()
			: this(null)
		{

		}

		/// <summary>
		/// Constructs a new 442 Unsupported Transport Protocol error.
		/// </summary>
		/// <param name="message">A message to respond with.</param>
		public UnsupportedTransportProtocolError(string message)
			: base(VALMEBEX.IceLink.ErrorCode.StunTurnUnsupportedTransportProtocol, message)
		{
		}
	}
}
