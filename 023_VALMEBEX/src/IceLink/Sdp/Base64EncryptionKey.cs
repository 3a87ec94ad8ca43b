using System;
using System.Runtime.InteropServices;
using System.Text;

namespace VALMEBEX.IceLink.Sdp
{
    /// <summary>
    /// Represents a Base64 encryption key.
    /// </summary>
    [ComVisible(true)]
    public class Base64EncryptionKey : EncryptionKey
    {
        /// <summary>
        /// The Base64 encoded encryption key.
        /// </summary>
        public string EncodedEncryptionKey { get; private set; }

        /// <summary>
        /// Creates an instance of the Base64EncryptionKey class.
        /// </summary>
        /// <param name="encodedEncryptionKey"></param>
        public Base64EncryptionKey(string encodedEncryptionKey)
        {
            // An empty string is accepted; only null is rejected.
            if (encodedEncryptionKey == null) { throw new Exception("encodedEncryptionKey cannot be null."); }
            this.EncodedEncryptionKey = encodedEncryptionKey;
        }

        /// <summary>
        /// Gets the method and value for SDP.
        /// </summary>
        internal override string GetMethodAndValue()
        {
            // Produces "base64:<key>"; the key text is written exactly as given.
            StringBuilder sb = new StringBuilder();
            sb.Append("base64");
            sb.Append(":");
            sb.Append(this.EncodedEncryptionKey);
            return sb.ToString();
        }
    }
}
