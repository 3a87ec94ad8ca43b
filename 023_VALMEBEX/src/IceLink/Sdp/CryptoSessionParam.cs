namespace VALMEBEX.IceLink.Sdp {
    /// <summary>
    /// Represents crypto session parameters.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public static class CryptoSessionParam {
        /// <summary>
        /// <see href="http://tools.ietf.org/html/rfc4568">RFC 4568: Do not encrypt the Secure RTP media stream, </see>
        /// </summary>
        public static string UnencryptedSRTP {
            // Session param tokens as they appear in the crypto attribute; parsing keeps them as
            // raw strings in SessionParams.
            get { return "UNENCRYPTED_SRTP"; }
        }

        /// <summary>
        /// <see href="http://tools.ietf.org/html/rfc4568">RFC 4568: Do not encrypt the Secure RTCP media streams,</see>
        /// </summary>
        public static string UnencryptedSRTCP {
            get { return "UNENCRYPTED_SRTCP"; }
        }

        /// <summary>
        /// <see href="http://tools.ietf.org/html/rfc4568">RFC 4568: Do not use authentication on the Secure RTP media stream</see>
        /// </summary>
        public static string UnauthenticatedSRTP {
            get { return "UNAUTHENTICATED_SRTP"; }
        }
    }
}
