using System;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// An X.509 certificate fingerprint.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public abstract class Fingerprint
    {
        /// <summary>
        /// Gets the MD2 algorithm.
        /// </summary>
        public static String Md2Algorithm { get { return "md2"; } }
        /// <summary>
        /// Gets the MD5 algorithm.
        /// </summary>
        public static String Md5Algorithm { get { return "md5"; } }
        /// <summary>
        /// Gets the SHA-1 algorithm.
        /// </summary>
        public static String Sha1Algorithm { get { return "sha-1"; } }
        /// <summary>
        /// Gets the SHA-224 algorithm.
        /// </summary>
        public static String Sha224Algorithm { get { return "sha-224"; } }
        /// <summary>
        /// Gets the SHA-256 algorithm.
        /// </summary>
        public static String Sha256Algorithm { get { return "sha-256"; } }
        /// <summary>
        /// Gets the SHA-384 algorithm.
        /// </summary>
        public static String Sha384Algorithm { get { return "sha-384"; } }
        /// <summary>
        /// Gets the SHA-512 algorithm.
        /// </summary>
        public static String Sha512Algorithm { get { return "sha-512"; } }

        /// <summary>
        /// Gets the Algorithm.
        /// </summary>
        public String Algorithm { get; private set; }
        /// <summary>
        /// Gets the Value.
        /// </summary>
        public String Value { get; private set; }

        /// <summary>
        /// Wraps the fingerprint.
        /// </summary>
        /// <param name="algorithm">The algorithm.</param>
        /// <param name="value">The value.</param>
        public Fingerprint(String algorithm, String value)
        {
            // Algorithm names are stored as given. They are not checked against the constants
            // above or normalised for case.
            Algorithm = algorithm;
            Value = value;
        }
    }
}
