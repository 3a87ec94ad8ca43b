/*
 * TLS credentials that decrypt an encrypted premaster secret and return the plain bytes.
 */
namespace Org.BouncyCastle.Crypto.Tls
{
    public interface TlsEncryptionCredentials
        : TlsCredentials
    {
        /// <exception cref="IOException"/>
        byte[] DecryptPreMasterSecret(byte[] encryptedPreMasterSecret);
    }
}
