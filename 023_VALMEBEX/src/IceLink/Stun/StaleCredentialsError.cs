using System;

namespace VALMEBEX.IceLink.Stun
{
    /// <summary>
    /// Represents a stale credentials error.
    /// </summary>
#if !SILVERLIGHT
    [System.Runtime.InteropServices.ComVisible(true)]
#endif
    public class StaleCredentialsError : Error
    {
        /// <summary>
        /// Gets the description of the error.
        /// </summary>
        public override string GetDescription()
        {
            var message = Code.ToString();
            if (Message == null)
            {
                Message = "Server responded with 430 Stale Credentials.";
            }
            message += " " + Message.Trim();
            return message;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="StaleCredentialsError"/> class.
        /// </summary>
        public StaleCredentialsError()
            : this(null)
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="StaleCredentialsError"/> class.
        /// </summary>
        public StaleCredentialsError(string message) : 
            base(ErrorCode.StunStaleCredentials, message)
        {
        }
    }
}
