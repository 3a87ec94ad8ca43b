using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Stun.Turn
{
	/// <summary>
	/// Forbidden error.
	/// </summary>
	[ComVisible(true)]
	public class ForbiddenError
		: Error
    {
        /// <summary>
        /// The fixed sentence about restrictions is always appended after the message, including
        /// when a custom message is given.
        /// </summary>
        public override string GetDescription()
        {
            var result = Code.ToString();
            if (Message == null)
            {
                Message = "Server responded with 403 Forbidden.";
            }
            result += " " + Message.Trim();
            result += " The request was valid but cannot be performed due to administrative or similar restrictions.";
            return result;
        }

        /// <summary>
		/// Constructs a new 403 Forbidden error.
		/// </summary>
        public ForbiddenError()
            : this(null)
		{

		}

        /// <summary>
		/// Constructs a new 403 Forbidden error.
		/// </summary>
        /// <param name="message">A message to respond with.</param>
        public ForbiddenError(string message)
            : base(VALMEBEX.IceLink.ErrorCode.StunTurnForbidden, message)
        {
        }
	}
}
