/*
 * A STUN error for a 400 Bad Request response, carrying the StunBadRequest error code.
 */
using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Stun
{
    [ComVisible(true)]
    public class BadRequestError : Error
    {
        /// <summary>
        /// When Message is null, a default text is stored into Message, so later calls reuse it.
        /// The result is the code, the trimmed message and a fixed sentence, joined by spaces.
        /// </summary>
        public override string GetDescription()
        {
            var code = Code.ToString();

            if (Message == null)
            {
                Message = "Server responded with 400 Bad Request.";
            }

            return code + " " + Message.Trim() + " Stun request was malformed.";
        }

        public BadRequestError()
            : this(null)
        {
        }

        public BadRequestError(string message)
            : base(VALMEBEX.IceLink.ErrorCode.StunBadRequest, message)
        {
        }
    }
}
