using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Stun
{
	/// <summary>
	/// Represents a 431 Integrity Check Failure error.
	/// </summary>
	[ComVisible(true)]
	public class IntegrityCheckFailureError : Error
	{
		/// <summary>
		/// Gets a short description of its error code identifier.
		/// </summary>
		/// <returns>Returns a short description of its error code identifier.</returns>
		public override string GetDescription()
		{
			var code = Code.ToString();
			// Fills in a default message on first call, which changes Message as a side effect.
			if(Message == null)
			{
				Message = "Server responded with 431 Integrity Check Failure.";
			}
			var message = Message.Trim();
			// The result is the error code followed by the trimmed message, separated by one
			// space.
			return code + " " + message;
		}

		/// <summary>
		/// Creates a new instance of the <see cref="VALMEBEX.IceLink.Stun.IntegrityCheckFailureError"/> class.
		/// </summary>
		public IntegrityCheckFailureError() : this(null) { }

		/// <summary>
		/// Creates a new instance of the <see cref="VALMEBEX.IceLink.Stun.IntegrityCheckFailureError"/> class.
		/// </summary>
		/// <param name="message">The error message.</param>
		public IntegrityCheckFailureError(string message) : base(ErrorCode.StunIntegrityCheckFailure, message) { }
	}
}
