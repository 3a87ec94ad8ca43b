using System;

namespace VALMEBEX.IceLink.Stun
{
    /// <summary>
    /// Represents a missing username error.
    /// </summary>
#if !SILVERLIGHT
    [System.Runtime.InteropServices.ComVisible(true)]
#endif
    public class MissingUsernameError : Error
    {
        /// <summary>
        /// Gets the description of the error.
        /// </summary>
        public override string GetDescription()
        {
            var message = Code.ToString();
            if (Message == null)
            {
                Message = "Server responded with 432 Missing Username.";
            }
            message += " " + Message.Trim();
            return message;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="MissingUsernameError"/> class.
        /// </summary>
        public MissingUsernameError() : this(null)
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="MissingUsernameError"/> class.
        /// </summary>
        public MissingUsernameError(string message) 
            : base(ErrorCode.StunMissingUsername, message)
        {
        }
    }
}
