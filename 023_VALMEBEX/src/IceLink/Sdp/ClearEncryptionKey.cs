using System;
using System.Runtime.InteropServices;
using System.Text;

namespace VALMEBEX.IceLink.Sdp
{
    /// <summary>
    /// Represents a clear encryption key.
    /// </summary>
    [ComVisible(true)]
    public class ClearEncryptionKey : EncryptionKey
    {
        /// <summary>
        /// The clear encryption key.
        /// </summary>
        public string EncryptionKey { get; private set; }

        /// <summary>
        /// Creates an instance of the ClearEncryptionKey class.
        /// </summary>
        /// <param name="encryptionKey"></param>
        public ClearEncryptionKey(string encryptionKey)
        {
            // Only null is rejected; the key text is written verbatim, so it must not contain line
            // breaks.
            if (encryptionKey == null) { throw new Exception("encryptionKey cannot be null."); }
            this.EncryptionKey = encryptionKey;
        }

        /// <summary>
        /// Gets the method and value for SDP.
        /// </summary>
        internal override string GetMethodAndValue()
        {
            // Produces "clear:<key>".
            StringBuilder sb = new StringBuilder();
            sb.Append("clear");
            sb.Append(":");
            sb.Append(this.EncryptionKey);
            return sb.ToString();
        }
    }
}
