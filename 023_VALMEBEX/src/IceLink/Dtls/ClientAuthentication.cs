/*
 * Checks the remote DTLS server's certificate against an expected fingerprint and supplies this
 * side's RSA certificate and key as client credentials, using the BouncyCastle TLS API. During the
 * handshake, NotifyServerCertificate receives the server's certificate list. Only the first
 * certificate is hashed, with SHA-1 or SHA-256, and compared to the configured fingerprint; an
 * unknown algorithm or a mismatch aborts the handshake with a fatal alert. When the server asks
 * for a client certificate, GetClientCredentials turns the stored RSA key into BouncyCastle
 * parameters and rewraps the certificate bytes as a TLS Certificate message. ClientProtocol
 * subclasses the DTLS client protocol only to log each handshake message before the base class
 * handles it.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Collections;

using System.Runtime.Serialization.Json;

using System.ServiceModel.Web;
using System.ServiceModel;
using System.ServiceModel.Description;

using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Crypto.Signers;
using Org.BouncyCastle.Security.Certificates;
using Org.BouncyCastle.X509;
using Org.BouncyCastle.Math;
using Org.BouncyCastle.Crypto.Encodings;
using Org.BouncyCastle.Crypto.Engines;
using Org.BouncyCastle.Crypto.Parameters;
using Org.BouncyCastle.OpenSsl;
using Org.BouncyCastle.Utilities.IO.Pem;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.Utilities.Encoders;
using Org.BouncyCastle.Utilities.IO;
using Org.BouncyCastle.Math.EC;
using Org.BouncyCastle.Crypto.Generators;
using Org.BouncyCastle.Crypto.Prng;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Asn1.Ocsp;
using Org.BouncyCastle.Asn1.Cms;
using Org.BouncyCastle.Asn1.Oiw;
using Org.BouncyCastle.Asn1.Pkcs;
using Org.BouncyCastle.Crypto.Tls;
using Org.BouncyCastle.Utilities;
using Org.BouncyCastle.Utilities.Collections;
using Org.BouncyCastle.Utilities.Date;
using Org.BouncyCastle.Utilities.Net;

namespace VALMEBEX.IceLink.Dtls
{
    /// <summary>
    /// Handles the authentication of the connection to a remote entitiy.
    /// </summary>
    internal class ClientAuthentication : TlsAuthentication
    {
        /// <summary>
        /// Passed unchanged to DefaultTlsSignerCredentials when client credentials are built.
        /// </summary>
        private TlsContext mContext;

        /// <summary>
        /// Gets the remote fingerprint algorithm.
        /// </summary>
        /// <value>The remote fingerprint algorithm.</value>
        public string RemoteFingerprintAlgorithm { get; private set; }

        /// <summary>
        /// Gets the remote fingerprint.
        /// </summary>
        /// <value>The remote fingerprint.</value>
        public string RemoteFingerprint { get; private set; }

        /// <summary>
        /// Gets the certificate.
        /// </summary>
        /// <value>The certificate.</value>
        public DtlsCertificate Certificate { get; private set; }

        /// <summary>
        /// Gets the on remote certificate action.
        /// </summary>
        /// <value>The on remote certificate action.</value>
        public Action1<DtlsCertificate> OnRemoteCertificate { get; private set; }

        /// <summary>
        /// Creates a new instance.
        /// </summary>
        /// <param name="context">The TLS context.</param>
        public ClientAuthentication(TlsContext context, DtlsCertificate certificate, string remoteFingerprintAlgorithm, string remoteFingerprint, Action1<DtlsCertificate> onRemoteCertificate)
        {
            // Values are stored as given, with no null checks. RemoteFingerprintAlgorithm and
            // RemoteFingerprint are dereferenced in NotifyServerCertificate, so both must be
            // non-null before the handshake reaches that point.
            this.mContext = context;
            this.Certificate = certificate;
            this.RemoteFingerprintAlgorithm = remoteFingerprintAlgorithm;
            this.RemoteFingerprint = remoteFingerprint;
            this.OnRemoteCertificate = onRemoteCertificate;
        }

        /// <summary>
        /// Handle the server certificate response.
        /// </summary>
        /// <param name="serverCertificate">The server certificate.</param>
        public virtual void NotifyServerCertificate(Certificate serverCertificate)
        {
            // Check if there's a certificate.
            if (serverCertificate == null)
            {
                // A missing certificate message is rejected with bad_certificate, so a server that
                // presents no certificate can never pass the fingerprint check.
                throw new TlsFatalAlert(AlertDescription.bad_certificate);
            }
            X509CertificateStructure[] certList = serverCertificate.GetCertificateList();
            if (certList == null || certList.Length == 0)
            {
                throw new TlsFatalAlert(AlertDescription.bad_certificate);
            }
            // Only the first certificate in the list is hashed and any later entries are ignored;
            // acceptance rests solely on the fingerprint match below.
            X509CertificateStructure certificate = certList[0];

            // Check fingerprint.
            string certificateFingerprint = null;
            // The algorithm name is matched case-insensitively, so "SHA-256", "sha256" and "Sha2"
            // all select SHA-256. Any other name fails the handshake with access_denied.
            switch (RemoteFingerprintAlgorithm.ToLower())
            {
                case "sha2":
                case "sha256":
                case "sha-256":
                    // The fingerprint is the hash of the certificate's encoded bytes, rendered as
                    // a hex string.
                    certificateFingerprint = HashContextBase.Compute(HashType.Sha256, DataBuffer.Wrap(certificate.GetEncoded())).ToHexString();
                    break;

                case "sha":
                case "sha1":
                case "sha-1":
                    certificateFingerprint = HashContextBase.Compute(HashType.Sha1, DataBuffer.Wrap(certificate.GetEncoded())).ToHexString();
                    break;

                default:
                    throw new TlsFatalAlert(AlertDescription.access_denied);
            }
            // Colons are stripped from the expected value and both sides are lower-cased, so an
            // expected "AB:CD:EF" matches a computed "abcdef". Any other formatting difference
            // counts as a mismatch and ends with access_denied.
            if (certificateFingerprint.ToLower() != RemoteFingerprint.Replace(":", "").ToLower())
            {
                throw new TlsFatalAlert(AlertDescription.access_denied);
            }

            // Parsing into a DtlsCertificate only feeds the OnRemoteCertificate notification. A
            // parse failure is logged and swallowed, so the handshake still continues, because the
            // fingerprint has already matched.
            DtlsCertificate remoteCertificate = null;
            try
            {
                remoteCertificate = DtlsCertificate.ParseBytes(certificate.GetEncoded());
            }
            catch (Exception ex)
            {
                Log.Error("Could not process remote DTLS certificate.", ex);
            }
            if (remoteCertificate != null && OnRemoteCertificate != null)
            {
                // Invoked synchronously inside the handshake; an exception thrown by the callback
                // is not caught here and propagates into the handshake.
                OnRemoteCertificate(remoteCertificate);
            }
        }

        /// <summary>
        /// Gets the credentials of the DTLS client.
        /// </summary>
        /// <returns>The credentials.</returns>
        /// <param name="certificateRequest">Certificate request.</param>
        public virtual TlsCredentials GetClientCredentials(CertificateRequest certificateRequest)
        {
            Log.Debug("Generating DTLS 'client certificate' message.");

            // Returning null means no client certificate is offered. This happens when the server
            // did not list rsa_sign among the acceptable certificate types, since only an RSA key
            // is available to sign with.
            byte[] certificateTypes = certificateRequest.CertificateTypes;
            if (certificateTypes == null || !Arrays.Contains(certificateTypes, ClientCertificateType.rsa_sign))
            {
                return null;
            }

            // Parse the signature algorithms from the request and check that we have a match.
            SignatureAndHashAlgorithm signatureAndHashAlgorithm = null;
            // When the request carries no signature algorithm list, signatureAndHashAlgorithm
            // stays null and the credentials are built without one. When a list is present, the
            // first RSA entry in the server's order is used; a list with no RSA entry yields no
            // client credentials.
            IList sigAlgs = certificateRequest.SupportedSignatureAlgorithms;
            if (sigAlgs != null)
            {
                foreach (SignatureAndHashAlgorithm alg in sigAlgs)
                {
                    if (alg.Signature == SignatureAlgorithm.rsa)
                    {
                        signatureAndHashAlgorithm = alg;
                        break;
                    }
                }
                if (signatureAndHashAlgorithm == null)
                {
                    return null;
                }
            }

            // Each RSA component of the stored key becomes a positive BigInteger (sign 1), so byte
            // arrays whose top bit is set are not read as negative numbers. This relies on
            // Certificate.Key being an RsaKey.
            RsaPrivateCrtKeyParameters x = new RsaPrivateCrtKeyParameters(
                new BigInteger(1, ((RsaKey)Certificate.Key).Modulus),
                new BigInteger(1, ((RsaKey)Certificate.Key).PublicExponent),
                new BigInteger(1, ((RsaKey)Certificate.Key).PrivateExponent),
                new BigInteger(1, ((RsaKey)Certificate.Key).Prime1),
                new BigInteger(1, ((RsaKey)Certificate.Key).Prime2),
                new BigInteger(1, ((RsaKey)Certificate.Key).Exponent1),
                new BigInteger(1, ((RsaKey)Certificate.Key).Exponent2),
                new BigInteger(1, ((RsaKey)Certificate.Key).Coefficient));

            var certificateBytes = Certificate.GetBytes();
            using (var byteStream = new MemoryStream())
            {
                // NOTE: Without this we get a bad_input_variable exception on b/g
                // calls to TlsUtilities.ReadUint24() in Certificate.Parse when the
                // byte[] didn't explicitly have these bytes at the start.
                int length = certificateBytes.Length;
                // Certificate.Parse expects a TLS Certificate message body: a 24-bit total list
                // length, then each certificate with its own 24-bit length. For an 800-byte
                // certificate this writes 803 (0x000323), then 800 (0x000320), then the 800 bytes.
                TlsUtilities.WriteUint24(length + 3, byteStream);
                TlsUtilities.WriteUint24(length, byteStream);

                byteStream.Write(certificateBytes, 0, certificateBytes.Length);
                // Rewinds so Parse reads from the start of what was just written.
                byteStream.Seek(0, SeekOrigin.Begin);
                Certificate cert = Org.BouncyCastle.Crypto.Tls.Certificate.Parse(byteStream);
                // Pairs the parsed certificate with the private key and the chosen signature/hash
                // algorithm, which may be null as described above.
                return new DefaultTlsSignerCredentials(mContext, cert, x, signatureAndHashAlgorithm);
            }
        }
    }

    internal partial class ClientProtocol : Org.BouncyCastle.Crypto.Tls.DtlsClientProtocol
    {
        /// <summary>
        /// Each instance gives the base protocol its own SecureRandom.
        /// </summary>
        public ClientProtocol() : base(new SecureRandom())
        {
        }

        /// <summary>
        /// This and every override below logs which handshake message is being handled, then
        /// delegates unchanged to the base class, so changing them affects only logging.
        /// </summary>
        protected override void ProcessCertificateRequest(Org.BouncyCastle.Crypto.Tls.DtlsClientProtocol.ClientHandshakeState state, byte[] body)
        {
            Log.Debug("Processing DTLS 'certificate request' message.");
            base.ProcessCertificateRequest(state, body);
        }

        protected override void ProcessCertificateStatus(Org.BouncyCastle.Crypto.Tls.DtlsClientProtocol.ClientHandshakeState state, byte[] body)
        {
            Log.Debug("Processing DTLS 'certificate status' message.");
            base.ProcessCertificateStatus(state, body);
        }

        protected override void ProcessFinished(byte[] body, byte[] expected_verify_data)
        {
            Log.Debug("Processing DTLS 'finished' message.");
            base.ProcessFinished(body, expected_verify_data);
        }

        protected override byte[] ProcessHelloVerifyRequest(DtlsClientProtocol.ClientHandshakeState state, byte[] body)
        {
            Log.Debug("Processing DTLS 'hello verify request' message.");
            return base.ProcessHelloVerifyRequest(state, body);
        }

        protected override void ProcessNewSessionTicket(Org.BouncyCastle.Crypto.Tls.DtlsClientProtocol.ClientHandshakeState state, byte[] body)
        {
            Log.Debug("Processing DTLS 'new session ticket' message.");
            base.ProcessNewSessionTicket(state, body);
        }

        protected override Certificate ProcessServerCertificate(Org.BouncyCastle.Crypto.Tls.DtlsClientProtocol.ClientHandshakeState state, byte[] body)
        {
            Log.Debug("Processing DTLS 'server certificate' message.");
            return base.ProcessServerCertificate(state, body);
        }

        protected override void ProcessServerHello(Org.BouncyCastle.Crypto.Tls.DtlsClientProtocol.ClientHandshakeState state, byte[] body)
        {
            Log.Debug("Processing DTLS 'server hello' message.");
            base.ProcessServerHello(state, body);
        }

        protected override void ProcessServerKeyExchange(Org.BouncyCastle.Crypto.Tls.DtlsClientProtocol.ClientHandshakeState state, byte[] body)
        {
            Log.Debug("Processing DTLS 'server key exchange' message.");
            base.ProcessServerKeyExchange(state, body);
        }

        protected override byte[] GenerateCertificateVerify(Org.BouncyCastle.Crypto.Tls.DtlsClientProtocol.ClientHandshakeState state, DigitallySigned certificateVerify)
        {
            Log.Debug("Generating DTLS 'certificate verify' message.");
            return base.GenerateCertificateVerify(state, certificateVerify);
        }

        protected override byte[] GenerateClientHello(Org.BouncyCastle.Crypto.Tls.DtlsClientProtocol.ClientHandshakeState state, TlsClient client)
        {
            Log.Debug("Generating DTLS 'client hello' message.");
            return base.GenerateClientHello(state, client);
        }

        protected override byte[] GenerateClientKeyExchange(Org.BouncyCastle.Crypto.Tls.DtlsClientProtocol.ClientHandshakeState state)
        {
            Log.Debug("Generating DTLS 'client key exchange' message.");
            return base.GenerateClientKeyExchange(state);
        }
    }
}
