/*
 * Client-side TLS authentication: NotifyServerCertificate receives the server certificate, and
 * GetClientCredentials returns credentials for a certificate request.
 */
namespace Org.BouncyCastle.Crypto.Tls
{
    public interface TlsAuthentication
    {
        /// <exception cref="IOException"/>
        void NotifyServerCertificate(Certificate serverCertificate);

        /// <exception cref="IOException"/>
        TlsCredentials GetClientCredentials(CertificateRequest certificateRequest);
    }
}
