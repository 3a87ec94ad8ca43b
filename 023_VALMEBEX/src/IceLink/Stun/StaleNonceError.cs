using System;

namespace VALMEBEX.IceLink.Stun
{
    /// <summary>
    /// Represents a stale nonce error.
    /// </summary>
#if !SILVERLIGHT
    [System.Runtime.InteropServices.ComVisible(true)]
#endif
    public class StaleNonceError : Error
    {
        /// <summary>
        /// Gets the description of the error.
        /// </summary>
        public override string GetDescription()
        {
            var message = Code.ToString();
            if (Message == null)
            {
                Message = "Server responded with 438 Stale Nonce.";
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
        /// Initializes a new instance of the <see cref="StaleNonceError"/> class.
        /// </summary>
        public StaleNonceError() 
            : this(null, null, null)
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="StaleNonceError"/> class.
        /// </summary>
        /// <param name="message"></param>
        public StaleNonceError(string message)
            : this(message, null, null)
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="StaleNonceError"/> class.
        /// </summary>
        /// <param name="nonce"></param>
        /// <param name="realm"></param>
        public StaleNonceError(NonceAttribute nonce, RealmAttribute realm)
            : this(null, nonce, realm)
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="StaleNonceError"/> class.
        /// </summary>
        /// <param name="message"></param>
        /// <param name="nonce"></param>
        /// <param name="realm"></param>
        public StaleNonceError(string message, NonceAttribute nonce, RealmAttribute realm)
            : base(ErrorCode.StunStaleNonce, message)
        {
            Nonce = nonce;
            Realm = realm;
        }
    }
}
