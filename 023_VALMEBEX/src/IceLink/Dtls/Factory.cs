/*
 * Builds the DTLS endpoints that the transport uses, and always returns the BouncyCastle server
 * and client. The certificate, cipher suites, versions, expected remote fingerprint, protection
 * profiles and both callbacks are passed through unchanged.
 */
namespace VALMEBEX.IceLink.Dtls
{
    /// <summary>
    /// Creates the DTLS client and server that the transport drives (the BouncyCastle ones).
    /// </summary>
    internal class Factory
    {
        /// <summary>
        /// The server accepts a range of protocol versions, from minVersion to maxVersion, while
        /// the client is given one version.
        /// </summary>
        public static IServer Server(string id, DtlsCertificate certificate, DtlsCipherSuite[] cipherSuites, DtlsProtocolVersion minVersion, DtlsProtocolVersion maxVersion, DtlsFingerprint remoteFingerprint, int[] protectionProfiles, Action1<byte[]> onRemoteCertificate, Action1<DataBuffer> sendCallback)
        {
            return new BouncyCastle.Server(certificate, cipherSuites, minVersion, maxVersion, remoteFingerprint, protectionProfiles, onRemoteCertificate, sendCallback);
        }

        public static IClient Client(string id, DtlsCertificate certificate, DtlsCipherSuite[] cipherSuites, DtlsProtocolVersion version, DtlsFingerprint remoteFingerprint, int[] protectionProfiles, Action1<byte[]> onRemoteCertificate, Action1<DataBuffer> sendCallback)
        {
            return new BouncyCastle.Client(certificate, cipherSuites, version, remoteFingerprint, protectionProfiles, onRemoteCertificate, sendCallback);
        }
    }
}
