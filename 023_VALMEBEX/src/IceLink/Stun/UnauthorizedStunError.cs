using System;

namespace VALMEBEX.IceLink.Stun
{
    /// <summary>
    /// Represents an unauthorized STUN error.
    /// </summary>
#if !SILVERLIGHT
    [System.Runtime.InteropServices.ComVisible(true)]
#endif
    public class UnauthorizedStunError : Error
    {
        /// <summary>
        /// Gets the description of the error.
        /// </summary>
        public override string GetDescription()
        {
            var message = Code.ToString();
            if (Message == null)
            {
                Message = "Server responded with 401 Unauthorized.";
            }
            message += " " + Message.Trim();
            message += " Nonce: " + (Nonce != null ? Nonce.Value : "missing");
            message += " Realm: " + (Realm != null ? Realm.Value : "missing");
            return message;
        }

        /// <summary>
        /// Gets the nonce.
        /// </summary>
        public NonceAttribute Nonce { get; private set; }

        /// <summary>
        /// Gets the realm.
        /// </summary>
        public RealmAttribute Realm { get; private set; }

        /// <summary>
        /// Initializes a new instance of the <see cref="UnauthorizedStunError"/> class.
        /// </summary>
        public UnauthorizedStunError()
            : this(null)
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="UnauthorizedStunError"/> class.
        /// </summary>
        /// <param name="message"></param>
        public UnauthorizedStunError(string message)
            : this(null, null, message)
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="UnauthorizedStunError"/> class.
        /// </summary>
        /// <param name="nonce"></param>
        /// <param name="realm"></param>
        /// <param name="message"></param>
        public UnauthorizedStunError(NonceAttribute nonce, RealmAttribute realm, string message) :
            base(ErrorCode.StunUnauthorized, message)
        {
            Nonce = nonce;
            Realm = realm;
        }
    }
}
