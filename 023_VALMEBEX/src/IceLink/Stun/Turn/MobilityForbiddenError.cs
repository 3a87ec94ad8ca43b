using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Stun.Turn
{
	/// <summary>
	/// Mobility Forbidden error.
	/// </summary>
	[ComVisible(true)]
	public class MobilityForbiddenError
		: Error
	{
		/// <summary>
		/// Like ForbiddenError, this appends a fixed restrictions sentence after any message.
		/// </summary>
		public override string GetDescription()
		{
			var result = Code.ToString();
			if (Message == null)
			{
				Message = "Server responded with 405 Mobility Forbidden.";
			}
			result += " " + Message.Trim();
			result += " The request was valid but cannot be performed due to administrative or similar restrictions.";
			return result;
		}

		/// <summary>
		/// Constructs a new 405 Mobility Forbidden error.
		/// </summary>
		public MobilityForbiddenError()
			: this(null)
		{

		}

		/// <summary>
		/// Constructs a new 405 Mobility Forbidden error.
		/// </summary>
		/// <param name="message">A message to respond with.</param>
        public MobilityForbiddenError(string message)
            : base(VALMEBEX.IceLink.ErrorCode.StunTurnMobilityForbidden, message)
		{
		}
	}
}
