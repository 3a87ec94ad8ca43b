using System;

namespace VALMEBEX.IceLink.Stun
{
    /// <summary>
    /// Represents a try alternate STUN error.
    /// </summary>
#if !SILVERLIGHT
    [System.Runtime.InteropServices.ComVisible(true)]
#endif
    public class TryAlternateStunError : Error
    {
        /// <summary>
        /// Gets the description of the error.
        /// </summary>
        public override string GetDescription()
        {
            var message = Code.ToString();
            if (Message == null)
            {
                Message = "Server responded with 300 Try Alternate.";
            }
            message += " " + Message.Trim();
            if (AlternateServer != null)
            {
                message += " " + AlternateServer.ToString();
            }
            else
            {
                message += " Alternate server attribute missing.";
            }
            return message;
        }

        /// <summary>
        /// Gets the alternate server.
        /// </summary>
        public AlternateServerAttribute AlternateServer { get; private set; }

        /// <summary>
        /// Initializes a new instance of the <see cref="TryAlternateStunError"/> class.
        /// </summary>
        internal TryAlternateStunError(string message, AlternateServerAttribute alternateServer) : 
            base(ErrorCode.StunTryAlternate, message)
        {
            AlternateServer = alternateServer;
        }
    }
}
