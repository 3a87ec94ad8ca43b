using VALMEBEX;
using VALMEBEX.IceLink.Sdp;
using System;

namespace VALMEBEX.IceLink.Sdp {
    /// <summary>
    /// Encryption key.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public abstract class EncryptionKey {
        /// <summary>
        /// Gets the method and value.
        /// </summary>
        internal abstract string GetMethodAndValue();

        /// <summary>
        /// Parses the specified string as a SDP encryption key.
        /// </summary>
        /// <param name="s">The string.</param>
        public static EncryptionKey Parse(string s) {
            // Drops the two-character "k=" prefix, so s must include it.
            s = s.Substring(2);
            var colonIndex = s.IndexOf(":");
            var method = string.Empty;
            var value = string.Empty;
            // With no colon, the whole text is the method and the value is null, e.g. "k=prompt".
            if (colonIndex == -1) {
                method = s;
                value = null;
            } else {
                method = s.Substring(0, colonIndex);
                value = s.Substring(colonIndex + 1);
            }
            EncryptionKey encryptionKey = null;
            // An unknown method gives null rather than throwing.
            switch (method) {
                case "clear":
                    encryptionKey = new ClearEncryptionKey(value);
                    break;
                case "base64":
                    encryptionKey = new Base64EncryptionKey(value);
                    break;
                case "uri":
                    // A value that is not a valid URI also gives null instead of an exception.
                    try {
                        encryptionKey = new UriEncryptionKey(new Uri(value));
                    }
                    catch (Exception) {
                        encryptionKey = null;
                    }
                    break;
                case "prompt":
                    encryptionKey = new PromptEncryptionKey();
                    break;
            }
            return encryptionKey;
        }

        /// <summary>
        /// Returns a <see cref="System.String"/> that represents this instance.
        /// </summary>
        public override string ToString() {
            return "k=" + GetMethodAndValue();
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="EncryptionKey"/> class.
        /// </summary>
        protected EncryptionKey() {
        
        }
    }
}
