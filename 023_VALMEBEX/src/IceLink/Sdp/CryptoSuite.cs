namespace VALMEBEX.IceLink.Sdp {
    /// <summary>
    /// Represents crypto-suites.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public static class CryptoSuite {
        /// <summary>
        /// AES in counter mode using 128-bit keys, and HMAC-SHA1 with an 80-bit authentication tag.
        /// </summary>
        public static string AesCM128HmacSha180 {
            get { return "AES_CM_128_HMAC_SHA1_80"; }
        }

        /// <summary>
        /// AES in counter mode using 128-bit keys, and HMAC-SHA1 with a 32-bit authentication tag.
        /// </summary>
        public static string AesCm128HmacSha132 {
            get { return "AES_CM_128_HMAC_SHA1_32"; }
        }

        /// <summary>
        /// No encryption, and HMAC-SHA1 with an 80-bit authentication tag.
        /// </summary>
        public static string NullHmacSha180 {
            get { return "NULL_HMAC_SHA1_80"; }
        }

        /// <summary>
        /// No encryption, and HMAC-SHA1 with a 32-bit authentication tag.
        /// </summary>
        public static string NullHmacSha132 {
            get { return "NULL_HMAC_SHA1_32"; }
        }

        /// <summary>
        /// Gets the encryption mode for the specified crypto-suite.
        /// </summary>
        public static EncryptionMode GetEncryptionMode(string cryptoSuite) {
            // Any suite not listed here, including null, maps to EncryptionMode.Null.
            if (cryptoSuite == AesCM128HmacSha180) {
                return EncryptionMode.Aes128Strong;
            } else if (cryptoSuite == AesCm128HmacSha132) {
                return EncryptionMode.Aes128Weak;
            } else if (cryptoSuite == NullHmacSha180) {
                return EncryptionMode.NullStrong;
            } else if (cryptoSuite == NullHmacSha132) {
                return EncryptionMode.NullWeak;
            }
            return EncryptionMode.Null;
        }

        /// <summary>
        /// Gets the crypto-suite for the specified encryption mode.
        /// </summary>
        public static string GetCryptoSuite(EncryptionMode encryptionMode) {
            // Inverse of GetEncryptionMode. Modes without a suite, such as Null, give null, so the
            // round trip holds only for the four listed suites.
            if (encryptionMode == EncryptionMode.Aes128Strong) {
                return AesCM128HmacSha180;
            } else if (encryptionMode == EncryptionMode.Aes128Weak) {
                return AesCm128HmacSha132;
            } else if (encryptionMode == EncryptionMode.NullStrong) {
                return NullHmacSha180;
            } else if (encryptionMode == EncryptionMode.NullWeak) {
                return NullHmacSha132;
            }
            return null;
        }
    }
}
