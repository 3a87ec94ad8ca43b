using System;
using System.Security.Cryptography;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Cryptography methods.
    /// </summary>
    internal static class Crypto
    {
        /// <summary>
        /// Creates an MD5 hash algorithm that conforms to current platform standards.
        /// </summary>
        /// <returns>A conforming hash algorithm.</returns>
        internal static HashAlgorithm Md5HashAlgorithm()
        {
            // In strict-compliance mode, a managed MD5 implementation is used instead of the
            // platform MD5.
            if (Platform.Instance.UseFipsAlgorithms)
            {
                return new MD5Managed();
            }
            return MD5.Create();
        }

        /// <summary>
        /// Creates an SHA1 hash algorithm that conforms to current platform standards.
        /// </summary>
        /// <returns>A conforming hash algorithm.</returns>
        internal static HashAlgorithm Sha1HashAlgorithm()
        {
            if (Platform.Instance.UseFipsAlgorithms)
            {
                // In compliance mode, the CryptoServiceProvider classes wrap the native validated
                // implementations. The Managed classes are used only outside that mode.
                return new SHA1CryptoServiceProvider();
            }
            return new SHA1Managed();
        }

        /// <summary>
        /// Creates an SHA256 hash algorithm that conforms to current platform standards.
        /// </summary>
        /// <returns>A conforming hash algorithm.</returns>
        internal static HashAlgorithm Sha256HashAlgorithm()
        {
            if (Platform.Instance.UseFipsAlgorithms)
            {
                return new SHA256CryptoServiceProvider();
            }
            return new SHA256Managed();
        }

        /// <summary>
        /// Creates an AES algorithm that conforms to current platform standards.
        /// </summary>
        /// <returns>A conforming symmetric algorithm.</returns>
        internal static SymmetricAlgorithm Aes()
        {
            if (Platform.Instance.UseFipsAlgorithms)
            {
                // Outside compliance mode, RijndaelManaged is returned. It has to be set to a
                // 128-bit block size to behave as AES.
                return new AesCryptoServiceProvider();
            }
            return new RijndaelManaged();
        }

        /// <summary>
        /// Creates an HMAC-MD5 algorithm that conforms to current platform standards.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <returns>An HMAC-MD5 algorithm.</returns>
        internal static HMAC HmacMd5(byte[] key)
        {
            if (Platform.Instance.UseFipsAlgorithms)
            {
                // This throws instead of falling back to another algorithm, so callers in
                // compliance mode must be ready for InvalidOperationException.
                throw new InvalidOperationException("HMAC-MD5 is not part of the Windows Platform FIPS validated cryptographic algorithms.");
            }
            return new HMACMD5(key);
        }

        /// <summary>
        /// Creates an HMAC-SHA1 algorithm that conforms to current platform standards.
        /// HMAC-SHA1 itself is not part of the Windows C# platform FIPS validated cryptographic algorithms, but works given that the underlying hash function is FIPS-compliant and the Microsoft .NET implementation does not override it to use unvalidated native code to implement HMAC-SHA1.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <returns>An HMAC-SHA1 algorithm.</returns>
        internal static HMAC HmacSha1(byte[] key)
        {
            // This ignores the compliance flag and always returns the same class, whatever the
            // mode.
            return new HMACSHA1(key);
        }

        /// <summary>
        /// Creates an HMAC-SHA256 algorithm that conforms to current platform standards.
        /// HMAC-SHA256 itself is not part of the Windows C# platform FIPS validated cryptographic algorithms, but works given that the underlying hash function is FIPS-compliant and the Microsoft .NET implementation does not override it to use unvalidated native code to implement HMAC-SHA256.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <returns>An HMAC-SHA256 algorithm.</returns>
        internal static HMAC HmacSha256(byte[] key)
        {
            return new HMACSHA256(key);
        }
    }
}
