using System;
using System.Linq;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// A DTLS X.509 Certificate and asymmetric key.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class DtlsCertificate : Certificate<DtlsCertificate, DtlsFingerprint>
    {
        private static AsymmetricKeyType _DefaultKeyType;

        static DtlsCertificate()
        {
            // New certificates use ECDSA keys unless the caller picks another key type.
            _DefaultKeyType = AsymmetricKeyType.Ecdsa;
        }
        /// <summary>
        /// Gets or sets the default asymmetric key type to use when generating new X.509 certificates from within the SDK.
        /// </summary>
        public static AsymmetricKeyType DefaultKeyType
        {
            get
            {
                return _DefaultKeyType;
            }
            // This setting is static and unguarded, so changing it affects every later generate
            // call that does not pass a key type.
            set
            {
                _DefaultKeyType = value;
            }
        }

        /// <summary>
        /// Creates a fingerprint.
        /// </summary>
        /// <param name="algorithm">The algorithm.</param>
        /// <param name="value">The value.</param>
        /// <returns>The fingerprint.</returns>
        protected override DtlsFingerprint CreateFingerprint(String algorithm, String value)
        {
            if (Log.IsDebugEnabled)
            {
                Log.Debug(String.Format("Calculated DTLS certificate fingerprint {0} for algorithm {1}.", value.ToString(), algorithm));
            }
            return new DtlsFingerprint(algorithm, value.ToString());
        }

        /// <summary>
        /// Creates a certificate.
        /// </summary>
        /// <returns>The certificate.</returns>
        protected override DtlsCertificate CreateCertificate()
        {
            return new DtlsCertificate();
        }

        /// <summary>
        /// Parses a DER-encoded certificate into a <see cref="DtlsCertificate" />.
        /// </summary>
        /// <param name="bytes">The byte array to parse.</param>
        /// <returns>A new <see cref="DtlsCertificate" />.</returns>
        public static DtlsCertificate ParseBytes(Byte[] bytes)
        {
            // The fresh instance is passed in so the generic base can fill in and return the
            // concrete type.
            return ParseBytes<DtlsCertificate, DtlsFingerprint>(bytes, new DtlsCertificate());
        }

        /// <summary>
        /// Generates a DTLS X.509 Certificate from your existing DTLS X.509 <see cref="DtlsCertificate" />. This new DTLS X.509 <see cref="DtlsCertificate" /> will securely reference the same public/private key pair, even though the certificate signatures will be different. This can allow signaling to transition from an old certificate to a new certificate without actually changing the identity fingerprint of the certificate.
        /// A typical use case would be to create long-lived certificates with extremely long or non-existing expiration times (because you don't want to have to recreate your certificates often and the volume of applications is very high), while also avoiding long-lived certificates (in the possibility that a long-lived certificate can be stolen and used to sign a bad certificate). Since most certificate cipher suites sign their certificates and certificate verify messages, this can dramatically decrease the value of stolen certificates and certificate signing keys.
        /// The syntax for DTLS X.509 Certificates is beyond the scope of this documentation. The IceLink .NET Reference Library includes a wrapper for the .NET X509Certificate2 class that can be used to parse DTLS X.509 Certificates.
        /// </summary>
        /// <param name="oldCertificate">The source certificate.</param>
        /// <returns>The new certificate that references the same public/private key pair as the source certificate.</returns>
        public static DtlsCertificate GenerateCertificateFromOldCertificate(DtlsCertificate oldCertificate)
        {
            // The new certificate reuses the old certificate's key pair, so fingerprints that
            // depend only on that key stay the same.
            return GenerateCertificateFromOldCertificate<DtlsCertificate, DtlsFingerprint>(oldCertificate, new DtlsCertificate());
        }

        /// <summary>
        /// Generates a DTLS X.509 Certificate from your existing DTLS X.509 <see cref="DtlsCertificate" />. This new DTLS X.509 <see cref="DtlsCertificate" /> will securely reference the same public/private key pair, even though the certificate signatures will be different. This can allow signaling to transition from an old certificate to a new certificate without actually changing the identity fingerprint of the certificate.
        /// A typical use case would be to create long-lived certificates with extremely long or non-existing expiration times (because you don't want to have to recreate your certificates often and the volume of applications is very high), while also avoiding long-lived certificates (in the possibility that a long-lived certificate can be stolen and used to sign a bad certificate). Since most certificate cipher suites sign their certificates and certificate verify messages, this can dramatically decrease the value of stolen certificates and certificate signing keys.
        /// The syntax for DTLS X.509 Certificates is beyond the scope of this documentation. The IceLink Reference Libraries include wrappers for the platform's respective X.509 Certificate classes that can be used to parse DTLS X.509 Certificates.
        /// </summary>
        /// <param name="oldCertificate">The source certificate.</param>
        /// <param name="expirationDate">The expiration date.</param>
        /// <returns>The new certificate that references the same public/private key pair as the source certificate.</returns>
        public static DtlsCertificate GenerateCertificateFromOldCertificate(DtlsCertificate oldCertificate, DateTime expirationDate)
        {
            return GenerateCertificateFromOldCertificate<DtlsCertificate, DtlsFingerprint>(oldCertificate, expirationDate, new DtlsCertificate());
        }

        /// <summary>
        /// Generates a self-signed X.509 <see cref="DtlsCertificate" /> and a new asymmetric key of the default key type.
        /// </summary>
        /// <returns>A new <see cref="DtlsCertificate" />.</returns>
        public static DtlsCertificate GenerateCertificate()
        {
            return GenerateCertificate(DefaultKeyType);
        }

        /// <summary>
        /// Generates a self-signed X.509 <see cref="DtlsCertificate" /> and a new asymmetric key.
        /// </summary>
        /// <param name="keyType">The key type.</param>
        /// <returns>A new <see cref="DtlsCertificate" />.</returns>
        public static DtlsCertificate GenerateCertificate(AsymmetricKeyType keyType)
        {
            // This overload always creates a new key, so each call produces a different identity.
            return GenerateCertificate(AsymmetricKey.CreateKey(keyType));
        }

        /// <summary>
        /// Generates a new X.509 <see cref="DtlsCertificate" /> with an existing asymmetric key.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <returns>A new <see cref="DtlsCertificate" />.</returns>
        public static DtlsCertificate GenerateCertificate(AsymmetricKey key)
        {
            return GenerateCertificate<DtlsCertificate, DtlsFingerprint>(key, new DtlsCertificate());
        }

        /// <summary>
        /// Generates a self-signed X.509 <see cref="DtlsCertificate" /> and a new asymmetric key.
        /// </summary>
        /// <param name="name">The subject and issuer name.</param>
        /// <returns>A new <see cref="DtlsCertificate" />.</returns>
        public static DtlsCertificate GenerateCertificate(string name)
        {
            return GenerateCertificate(name, DefaultKeyType);
        }

        /// <summary>
        /// Generates a self-signed X.509 <see cref="DtlsCertificate" /> and a new asymmetric key.
        /// </summary>
        /// <param name="name">The subject and issuer name.</param>
        /// <param name="keyType">The key type.</param>
        /// <returns>A new <see cref="DtlsCertificate" />.</returns>
        public static DtlsCertificate GenerateCertificate(string name, AsymmetricKeyType keyType)
        {
            return GenerateCertificate(name, AsymmetricKey.CreateKey(keyType));
        }

        /// <summary>
        /// Generates a new X.509 <see cref="DtlsCertificate" /> with an existing asymmetric key.
        /// </summary>
        /// <param name="name">The subject and issuer name.</param>
        /// <param name="key">The key.</param>
        /// <returns>A new <see cref="DtlsCertificate" />.</returns>
        public static DtlsCertificate GenerateCertificate(string name, AsymmetricKey key)
        {
            return GenerateCertificate<DtlsCertificate, DtlsFingerprint>(name, key, new DtlsCertificate());
        }

        /// <summary>
        /// Generates a new self-signed X.509 <see cref="DtlsCertificate" /> and a new asymmetric key.
        /// </summary>
        /// <param name="issuerName">The issuer's name.</param>
        /// <param name="subjectName">The subject's name.</param>
        /// <returns>A new <see cref="DtlsCertificate" />.</returns>
        public static DtlsCertificate GenerateCertificate(string issuerName, string subjectName)
        {
            return GenerateCertificate(issuerName, subjectName, DefaultKeyType);
        }

        /// <summary>
        /// Generates a new self-signed X.509 <see cref="DtlsCertificate" /> and a new asymmetric key.
        /// </summary>
        /// <param name="issuerName">The issuer's name.</param>
        /// <param name="subjectName">The subject's name.</param>
        /// <param name="keyType">The key type.</param>
        /// <returns>A new <see cref="DtlsCertificate" />.</returns>
        public static DtlsCertificate GenerateCertificate(string issuerName, string subjectName, AsymmetricKeyType keyType)
        {
            return GenerateCertificate(issuerName, subjectName, AsymmetricKey.CreateKey(keyType));
        }

        /// <summary>
        /// Generates a new X.509 <see cref="DtlsCertificate" /> with an existing asymmetric key.
        /// </summary>
        /// <param name="issuerName">The issuer's name.</param>
        /// <param name="subjectName">The subject's name.</param>
        /// <param name="key">The key.</param>
        /// <returns>A new <see cref="DtlsCertificate" />.</returns>
        public static DtlsCertificate GenerateCertificate(string issuerName, string subjectName, AsymmetricKey key)
        {
            return GenerateCertificate<DtlsCertificate, DtlsFingerprint>(issuerName, subjectName, key, new DtlsCertificate());
        }

        /// <summary>
        /// Generates a new self-signed X.509 <see cref="DtlsCertificate" /> and a new asymmetric key.
        /// </summary>
        /// <param name="issuerName">The issuer's name.</param>
        /// <param name="subjectName">The subject's name.</param>
        /// <param name="expirationDate">The expiration date.</param>
        /// <returns>A new <see cref="DtlsCertificate" />.</returns>
        public static DtlsCertificate GenerateCertificate(string issuerName, string subjectName, DateTime expirationDate)
        {
            return GenerateCertificate(issuerName, subjectName, expirationDate, DefaultKeyType);
        }

        /// <summary>
        /// Generates a new self-signed X.509 <see cref="DtlsCertificate" /> and a new asymmetric key.
        /// </summary>
        /// <param name="issuerName">The issuer's name.</param>
        /// <param name="subjectName">The subject's name.</param>
        /// <param name="expirationDate">The expiration date.</param>
        /// <param name="keyType">The key type.</param>
        /// <returns>A new <see cref="DtlsCertificate" />.</returns>
        public static DtlsCertificate GenerateCertificate(string issuerName, string subjectName, DateTime expirationDate, AsymmetricKeyType keyType)
        {
            return GenerateCertificate(issuerName, subjectName, expirationDate, AsymmetricKey.CreateKey(keyType));
        }

        /// <summary>
        /// Generates a new X.509 <see cref="DtlsCertificate" /> with an existing asymmetric key.
        /// </summary>
        /// <param name="issuerName">The issuer's name.</param>
        /// <param name="subjectName">The subject's name.</param>
        /// <param name="expirationDate">The expiration date.</param>
        /// <param name="key">The key.</param>
        /// <returns>A new <see cref="DtlsCertificate" />.</returns>
        public static DtlsCertificate GenerateCertificate(string issuerName, string subjectName, DateTime expirationDate, AsymmetricKey key)
        {
            return GenerateCertificate<DtlsCertificate, DtlsFingerprint>(issuerName, subjectName, expirationDate, key, new DtlsCertificate());
        }

        /// <summary>
        /// Creates a <see cref="DtlsCertificate" /> from an X509Certificate2 object.
        /// </summary>
        /// <param name="x509Certificate2">The X509Certificate2 certificate to use.</param>
        /// <returns>A new <see cref="DtlsCertificate" />.</returns>
        public static DtlsCertificate FromX509Certificate2(System.Security.Cryptography.X509Certificates.X509Certificate2 x509Certificate2)
        {
            // This parses RawData, so it throws on a null argument before the base method runs.
            return FromX509Certificate2<DtlsCertificate, DtlsFingerprint>(x509Certificate2, ParseBytes(x509Certificate2.RawData));
        }
    }

    /// <summary>
    /// A DTLS certificate fingerprint.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class DtlsFingerprint : Fingerprint
    {
        /// <summary>
        /// Creates a new instance of the <see cref="DtlsFingerprint" /> class.
        /// </summary>
        /// <param name="algorithm">The algorithm.</param>
        /// <param name="value">The value.</param>
        public DtlsFingerprint(String algorithm, String value)
            : base(algorithm, value)
        {
        }
    }
}
