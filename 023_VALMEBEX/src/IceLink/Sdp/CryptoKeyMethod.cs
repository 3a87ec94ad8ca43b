namespace VALMEBEX.IceLink.Sdp {
    /// <summary>
    /// Represents crypto key methods.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public static class CryptoKeyMethod {
        /// <summary>
        /// Gets the inline key method.
        /// </summary>
        public static string Inline {
            // Key method name used as the key in CryptoAttribute.KeyParams.
            get { return "inline"; }
        }
    }
}
