using System;

namespace VALMEBEX.IceLink.Stun
{
    /// <summary>
    /// Represents a STUN server error.
    /// </summary>
#if !SILVERLIGHT
    [System.Runtime.InteropServices.ComVisible(true)]
#endif
    public class ServerError : Error
    {
        /// <summary>
        /// Gets the description of the error.
        /// </summary>
        public override string GetDescription()
        {
            var message = Code.ToString();
            if (Message == null)
            {
                Message = "Server responded with 500 Server Error.";
            }
            message += " " + Message.Trim();
            return message;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="ServerError"/> class.
        /// </summary>
        public ServerError()
            : this(null)
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="ServerError"/> class.
        /// </summary>
        public ServerError(string message)
            : base(ErrorCode.StunServerError, message)
        {
        }
    }
}
