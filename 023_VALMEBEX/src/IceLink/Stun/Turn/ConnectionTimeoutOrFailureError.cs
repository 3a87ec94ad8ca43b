using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Stun.Turn
{
	/// <summary>
	/// Connection Timeout or Failure error.
	/// </summary>
	[ComVisible(true)]
	public class ConnectionTimeoutOrFailureError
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
				Message = "Server responded with 447 Connection Timeout or Failure.";
			}
			result += " " + Message.Trim();
			return result;
		}

		/// <summary>
		/// Constructs a new 447 Connection Timeout or Failure error.
		/// </summary>
        public ConnectionTimeoutOrFailureError()
			: this(null)
		{

		}

		/// <summary>
		/// Constructs a new 447 Connection Timeout or Failure error.
		/// </summary>
		/// <param name="message">A message to respond with.</param>
		public ConnectionTimeoutOrFailureError(string message)
			: base(VALMEBEX.IceLink.ErrorCode.StunTurnConnectionTimeoutOrFailure, message)
		{
		}
	}
}
