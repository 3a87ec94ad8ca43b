/*
 * Base contract for TLS credentials, exposing their Certificate.
 */
namespace Org.BouncyCastle.Crypto.Tls
{
    public interface TlsCredentials
    {
        Certificate Certificate { get; }
    }
}
