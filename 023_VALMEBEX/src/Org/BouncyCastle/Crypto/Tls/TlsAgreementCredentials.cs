/*
 * TLS credentials that derive a shared agreement value from the peer's public key.
 */
namespace Org.BouncyCastle.Crypto.Tls
{
    public interface TlsAgreementCredentials
        : TlsCredentials
    {
        /// <exception cref="IOException"/>
        byte[] GenerateAgreement(AsymmetricKeyParameter peerPublicKey);
    }
}
