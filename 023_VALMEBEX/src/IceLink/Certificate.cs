/*
 * Represents a self-signed X.509 certificate that is built from a name pair and an asymmetric key,
 * or parsed from bytes, and serialized lazily. Serialization runs GetBuffer → ToAsn1 → ToX509, and
 * each step caches its result under one shared lock. Once `_X509` holds a value the certificate is
 * sealed, and the field setters refuse changes until Regenerate clears the caches. Fingerprints
 * are hashed from the serialized bytes and cached per algorithm. Static helpers fill a
 * caller-supplied instance, so the derived type chooses the concrete class.
 */
using VALMEBEX.IceLink.Asn1;
using VALMEBEX.IceLink.X509;
using VALMEBEX.IceLink.X501;
using System;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using Attribute = VALMEBEX.IceLink.X501.Attribute;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// An X.509 certificate.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public abstract class Certificate<TCertificate, TFingerprint> 
        where TCertificate : Certificate<TCertificate, TFingerprint>
        where TFingerprint : Fingerprint
    {

        #region Fields

        /// <summary>
        /// Cached encoded forms of the certificate, from raw bytes to the ASN.1 tree to the X.509
        /// object. Each is built on demand and then reused. All three are cleared together by
        /// Regenerate and copied together by Clone.
        /// </summary>
        internal DataBuffer _Buffer;
        internal Sequence _Asn1;
        /// <summary>
        /// A non-null value here is what IsSealed reports, so assigning it locks every setter that
        /// calls CheckIfSealed.
        /// </summary>
        internal X509.Certificate _X509;

        /// <summary>
        /// Per-algorithm hash caches of the encoded bytes. They stay valid only while `_Buffer` is
        /// unchanged, so Regenerate resets them with it.
        /// </summary>
        internal DataBuffer _Md5Fingerprint;
        internal DataBuffer _Sha1Fingerprint;
        internal DataBuffer _Sha256Fingerprint;

        /// <summary>
        /// Source values for the to-be-signed part. ToX509 reads them, and FromX509 fills them from
        /// a parsed certificate.
        /// </summary>
        private string _IssuerName;
        private string _SubjectName;
        private DateTime _EffectiveDate;
        private DateTime _ExpirationDate;
        private byte[] _IssuerUniqueId;
        private byte[] _SubjectUniqueId;
        private Extensions _Extensions;
        private byte[] _SerialNumber;
        private AlgorithmIdentifier _SignatureAlgorithm;
        private AsymmetricKey _Key;

        /// <summary>
        /// Only stored and returned here; nothing in this class reads it to trigger regeneration.
        /// </summary>
        private bool _AutoRegenerate = true;
        /// <summary>
        /// Guards the lazy caches and Regenerate. Monitor locks are reentrant, so ToAsn1 can call
        /// ToX509 while already holding it.
        /// </summary>
        private object _SerializationLock = new object();

        #endregion

        #region Constructors

        /// <summary>
        /// Creates a new certificate instance.
        /// </summary>
        public Certificate() {
            // The default GUID string has 36 characters including 4 hyphens, so removing the
            // hyphens leaves a 32-character hex ID.
            Id = Guid.NewGuid().ToString().Replace("-", "");
        }

        #endregion

        #region Abstract Methdos

        /// <summary>
        /// Receives the algorithm name and the colon-separated uppercase hex digest built in
        /// CalculateFingerprint.
        /// </summary>
        protected abstract TFingerprint CreateFingerprint(string algorithm, string value);

        /// <summary>
        /// Create a new certificate for cloning.
        /// </summary>
        protected abstract TCertificate CreateCertificate();

        #endregion

        #region Id

        /// <summary>
        /// Gets or sets the ID.
        /// </summary>
        public string Id { get; set; }

        #endregion

        #region Clone

        /// <summary>
        /// Clones the certificate.
        /// </summary>
        /// <returns>
        /// The clone.
        /// </returns>
        public TCertificate Clone() {
            // create certificate
            var certificate = CreateCertificate();
            // Properties are copied before the cached encodings because the new instance has no
            // `_X509` yet. Copying `_X509` first would seal the clone and make these setters
            // throw. Arrays, extensions and the key are shared by reference, not duplicated.
            certificate.Id = Id;
            certificate.IssuerName = IssuerName;
            certificate.SubjectName = SubjectName;
            certificate.EffectiveDate = EffectiveDate;
            certificate.ExpirationDate = ExpirationDate;
            certificate.IssuerUniqueId = IssuerUniqueId;
            certificate.SubjectUniqueId = SubjectUniqueId;
            certificate.Extensions = Extensions;
            certificate.SerialNumber = SerialNumber;
            certificate.SignatureAlgorithm = SignatureAlgorithm;
            certificate.Key = Key;

            // Taken so that the buffer, tree, X.509 object and fingerprints come from one
            // consistent state rather than straddling a concurrent Regenerate.
            lock (_SerializationLock) {
                certificate._Buffer = _Buffer;
                certificate._Asn1 = _Asn1;
                certificate._X509 = _X509;
                certificate._Md5Fingerprint = _Md5Fingerprint;
                certificate._Sha1Fingerprint = _Sha1Fingerprint;
                certificate._Sha256Fingerprint = _Sha256Fingerprint;
            }

            return certificate;
        }

        #endregion

        #region Fingerprint

        /// <summary>
        /// Calculates the fingerprint.
        /// </summary>
        /// <param name="algorithm">The algorithm.</param>
        /// <returns></returns>
        public TFingerprint CalculateFingerprint(string algorithm) {

            // get bytes
            byte[] bytes = GetBytes();

            // attempt to locate previously calculated value
            DataBuffer fingerprintBuffer = null;
            // Each branch uses double-checked locking: an unlocked null test skips the lock once
            // cached, and the second test inside stops two threads from both hashing. GetBytes
            // runs before this choice, so even an unsupported name forces serialization.
            if (algorithm == Fingerprint.Sha256Algorithm) {
                if (_Sha256Fingerprint == null) {
                    lock (_SerializationLock) {
                        if (_Sha256Fingerprint == null) {
                            _Sha256Fingerprint = HashContextBase.Compute(HashType.Sha256, DataBuffer.Wrap(bytes));
                        }
                    }
                }
                fingerprintBuffer = _Sha256Fingerprint;

            }
            else if (algorithm == Fingerprint.Sha1Algorithm) {
                if (_Sha1Fingerprint == null) {
                    lock (_SerializationLock) {
                        if (_Sha1Fingerprint == null) {
                            _Sha1Fingerprint = HashContextBase.Compute(HashType.Sha1, DataBuffer.Wrap(bytes));
                        }
                    }
                }
                fingerprintBuffer = _Sha1Fingerprint;

            }
            else if (algorithm == Fingerprint.Md5Algorithm) {
                // Under FIPS mode MD5 is refused with a logged error, and the default (null)
                // fingerprint is returned instead of a hash.
                if (Platform.Instance.UseFipsAlgorithms) {
                    Log.Error("MD5 is not a permitted algorithm when FIPS is enabled");
                    return default(TFingerprint);
                }
                if (_Md5Fingerprint == null) {
                    lock (_SerializationLock) {
                        if (_Md5Fingerprint == null) {
                            _Md5Fingerprint = HashContextBase.Compute(HashType.Md5, DataBuffer.Wrap(bytes));
                        }
                    }
                }
                fingerprintBuffer = _Md5Fingerprint;

            }
            else {
                // Names other than the three supported constants log an error and also yield the
                // default (null) fingerprint.
                Log.Error(string.Format("Unsupported fingerprint algorithm: {0}.", algorithm));
                return default(TFingerprint);
            }

            // calculate value
            string hexString = fingerprintBuffer.ToHexString();
            // Pairs of hex digits are uppercased and joined by colons; for example, a digest with
            // hex "0a1bff" becomes "0A:1B:FF".
            var sb = new StringBuilder();
            for (int ii = 0; ii < hexString.Length; ii += 2) {
                if (ii > 0) { sb.Append(":"); }
                sb.Append(hexString.Substring(ii, 2).ToUpper());
            }

            // build fingerprint
            var fingerprint = CreateFingerprint(algorithm, sb.ToString());
            return fingerprint;
        }

        #endregion

        #region X509

        /// <summary>
        /// Gets whether the certificate has been sealed.
        /// </summary>
        public bool IsSealed {
            // The certificate counts as sealed as soon as an X.509 form exists, whether it was
            // built by ToX509 or assigned from a parsed certificate.
            get { return _X509 != null; }
        }

        /// <summary>
        /// Gets the issuer name. 
        /// </summary>
        public string IssuerName {
            get { return _IssuerName; }
            // The setters are internal so that only generation, parsing and cloning can change
            // these values, and only while unsealed.
            internal set {
                CheckIfSealed("Cannot set issuer name. Certificate is sealed.");
                _IssuerName = value;
            }
        }

        /// <summary>
        /// Gets the subject name. 
        /// </summary>
        public string SubjectName {
            get { return _SubjectName; }
            internal set {
                CheckIfSealed("Cannot set subject name. Certificate is sealed.");
                _SubjectName = value;
            }
        }

        /// <summary>
        /// Gets the effective date.
        /// </summary>
        public DateTime EffectiveDate {
            get { return _EffectiveDate; }
            internal set {
                CheckIfSealed("Cannot set effective date. Certificate is sealed.");
                _EffectiveDate = value;
            }
        }
        
        /// <summary>
        /// Gets the expiration date.
        /// </summary> 
        public DateTime ExpirationDate {
            get { return _ExpirationDate; }
            internal set {
                CheckIfSealed("Cannot set expiration date. Certificate is sealed.");
                _ExpirationDate = value;
            }
        }

        /// <summary>
        /// Gets the issuer unique ID. 
        /// </summary>
        internal byte[] IssuerUniqueId {
            get { return _IssuerUniqueId; }
            // Stores the caller's array reference as is. Later changes to that array affect this
            // certificate unless it has already been serialized.
            set {
                CheckIfSealed("Cannot set issuer unique ID. Certificate is sealed.");
                _IssuerUniqueId = value;
            }
        }

        /// <summary>
        /// Gets the subject unique UD.
        /// </summary>
        /// <value>The subject unique identifier.</value>
        internal byte[] SubjectUniqueId {
            get { return _SubjectUniqueId; }
            set {
                CheckIfSealed("Cannot set subject unique ID. Certificate is sealed.");
                _SubjectUniqueId = value;
            }
        }

        /// <summary>
        /// Gets the extensions.
        /// </summary>
        internal Extensions Extensions {
            get { return _Extensions; }
            set {
                CheckIfSealed("Cannot set extensions. Certificate is sealed.");
                _Extensions = value;
            }
        }

        /// <summary>
        /// Gets the serial number.
        /// </summary>
        internal byte[] SerialNumber {
            get { return _SerialNumber; }
            set {
                CheckIfSealed("Cannot set serial number. Certificate is sealed.");
                _SerialNumber = value;
            }
        }
        
        /// <summary>
        /// Gets the signature algorithm.
        /// </summary>
        internal AlgorithmIdentifier SignatureAlgorithm {
            get { return _SignatureAlgorithm; }
            set {
                CheckIfSealed("Cannot set signature algorithm. Certificate is sealed.");
                _SignatureAlgorithm = value;
            }
        }

        /// <summary>
        /// Gets the key.
        /// </summary>
        public AsymmetricKey Key {
            get { return _Key; }
            // Unlike the name and date setters, this one is public, but it still throws once the
            // certificate is sealed.
            set {
                CheckIfSealed("Cannot set key. Certificate is sealed.");
                _Key = value; }
        }
        
        #endregion

        #region Expiration

        /// <summary>
        /// Gets whether the certificate is expired.
        /// </summary>
        public bool IsExpired {
            // Compares raw tick counts with UTC now. A date that is exactly equal to now is not
            // yet expired.
            get {
                long now = DateTime.UtcNow.Ticks;
                long exp = ExpirationDate.Ticks;
                return now > exp;
            }
        }

        /// <summary>
        /// Gets whether the certificate is expiring.
        /// </summary>
        public bool IsExpiring {
            get {
                // True when less than Constants.TicksPerDay ticks remain. An already-expired
                // certificate has a negative difference, so it also reports expiring.
                return ExpirationDate.Ticks - DateTime.UtcNow.Ticks < Constants.TicksPerDay;
            }
        }

        /// <summary>
        /// Gets or sets whether the certificate
        /// should regenerate automatically when
        /// it expires or it expiring.
        /// </summary>
        public bool AutoRegenerate {
            get { return _AutoRegenerate; }
            set { _AutoRegenerate = value; }
        }

        /// <summary>
        /// Regenerates the certificate.
        /// </summary>
        public void Regenerate() {
            // The new expiry is DefaultExpirationSeconds (864000 s, ten days) from now. The
            // effective date is left as it was.
            var now = DateTime.UtcNow;
            var expirationDate = now.AddSeconds(DefaultExpirationSeconds);
            Regenerate(expirationDate);
        }

        /// <summary>
        /// Regenerates the certificate with the expiration date specified.
        /// </summary>
        /// <param name="expirationDate">The expiration date.</param>
        public void Regenerate(DateTime expirationDate) {
            // Holding the lock stops GetBuffer, CalculateFingerprint or Clone from seeing a
            // half-reset state.
            lock (_SerializationLock) {
                // clear serialization buffers
                _Buffer = null;
                _Asn1 = null;
                // Clearing `_X509` before the setters below is required: while it is set,
                // CheckIfSealed would make the ExpirationDate, SerialNumber and Key assignments
                // throw.
                _X509 = null;
                _Md5Fingerprint = null;
                _Sha1Fingerprint = null;
                _Sha256Fingerprint = null;

                // set expiration date
                ExpirationDate = expirationDate;

                // set serial number
                int newSerialNumber = LockedRandomizer.Next();
                // A new random 32-bit value, written as 4 bytes, gives the regenerated certificate
                // a distinct serial number.
                SerialNumber = Binary.ToBytes32(newSerialNumber, false);

                // regenerate key
                var key = Key;
                // Replaces the key with `Regenerate()`'s result when a key exists. A null key is
                // left null, and ToX509 will later throw for it.
                if (key != null) { Key = key.Regenerate(); }
            }
        }

        #endregion

        #region Serialization

        /// <summary>
        /// Gets the bytes.
        /// </summary>
        /// <returns>
        /// The encoded bytes.
        /// </returns>
        public byte[] GetBytes() {
            // Returns an array taken from the cached buffer, which is built via GetBuffer.
            return GetBuffer().ToArray();
        }

        /// <summary>
        /// Gets the buffer.
        /// </summary>
        /// <returns>
        /// The encoded buffer.
        /// </returns>
        public DataBuffer GetBuffer() {
            // Serializes on first use and caches the result. If ToAsn1 returns null, `_Buffer`
            // stays null and the next call tries again.
            if (_Buffer == null) {
                lock (_SerializationLock) {
                    if (_Buffer == null) {
                        var asn1 = ToAsn1();
                        if (asn1 != null) {
                            _Buffer = asn1.GetBuffer();
                        }
                    }
                }
            }
            return _Buffer;
        }

        /// <summary>
        /// Parses DER bytes and then fills `certificate` through FromAsn1. Input that is not a
        /// top-level sequence, or that fails conversion, yields null rather than an exception.
        /// </summary>
        internal static TC ParseBytes<TC, TF>(byte[] bytes, TC certificate)
            where TC : Certificate<TC, TF>
            where TF : Fingerprint
        {
            var any = Any.ParseBytes(bytes) as Sequence;
            if (any == null) {
                return null;
            }
            var c = FromAsn1<TC, TF>(any, certificate);
            if (c == null)
            {
                return null;
            }
            // Keeps the exact input bytes as the cache, so GetBytes and the fingerprints reflect
            // the bytes received, not a re-encoding.
            c._Buffer = DataBuffer.Wrap(bytes);
            return c;
        }

        /// <summary>
        /// Builds the ASN.1 tree from ToX509 once and caches it. ToX509 throws when the key lacks
        /// private data.
        /// </summary>
        internal Sequence ToAsn1() {

            // get asn.1
            if (_Asn1 == null) {
                lock (_SerializationLock) {
                    if (_Asn1 == null) {
                        var certificate = ToX509();
                        if (certificate != null) {
                            _Asn1 = certificate.ToAsn1();
                        }
                    }
                }
            }
            return _Asn1;
        }

        /// <summary>
        /// Converts the tree into an X.509 object and then fills the certificate from it. Null from
        /// either step propagates as null.
        /// </summary>
        internal static TC FromAsn1<TC, TF>(Sequence any, TC certificate) 
            where TC : Certificate<TC, TF>
            where TF : Fingerprint 
        {
            
            // convert bytes
            var x509Certificate = X509.Certificate.FromAsn1(any);
            if (x509Certificate == null) {
                return null;
            }
            var c = FromX509<TC, TF>(x509Certificate, certificate);
            if (c == null) {
                return null;
            }
            // Caches the parsed tree, so later serialization reuses it instead of rebuilding from
            // the fields.
            c._Asn1 = any;
            return c;
        }

        /// <summary>
        /// Builds and signs the X.509 form from the current fields the first time it is needed;
        /// this is the step that seals the certificate.
        /// </summary>
        internal X509.Certificate ToX509() {

            // build x509
            if (_X509 == null) {
                lock (_SerializationLock) {
                    if (_X509 == null) {

                        // ensure private key available
                        var key = Key;
                        // A private key is required because this method signs the to-be-signed
                        // data. A public-only key, such as one parsed from a peer certificate,
                        // throws here.
                        if (key == null || !key.HasPrivate())
                        {
                            throw new Exception("Key is missing private information.");
                        }

                        // build tbs
                        var tbsCertificate = new TbsCertificate();
                        // Version 3 is set, and the same SignatureAlgorithm goes into both the
                        // inner and outer fields, as FromX509 checks on parse.
                        tbsCertificate.Version = TbsCertificate.Version3;
                        tbsCertificate.SerialNumber = SerialNumber;
                        tbsCertificate.SignatureAlgorithm = SignatureAlgorithm;
                        // Issuer and subject are each encoded as a single common-name attribute
                        // holding a printable string.
                        tbsCertificate.Issuer = new Name(new RelativeDistinguishedName[] {
                            new RelativeDistinguishedName(new Attribute[] {
                                new Attribute(AttributeType.CommonName, new DirectoryString(IssuerName).ToAsn1Printable().GetBytes())
                            })
                        });
                        // Both validity bounds are written as UTC time values.
                        tbsCertificate.Validity = new Validity {
                            NotBefore = new Time(EffectiveDate, TimeType.Utc),
                            NotAfter = new Time(ExpirationDate, TimeType.Utc)
                        };
                        tbsCertificate.Subject = new Name(new RelativeDistinguishedName[] {
                            new RelativeDistinguishedName(new Attribute[] {
                                new Attribute(AttributeType.CommonName, new DirectoryString(SubjectName).ToAsn1Printable().GetBytes())
                            })
                        });
                        tbsCertificate.SubjectPublicKeyInfo = key.ToSubjectPublicKeyInfo();
                        tbsCertificate.IssuerUniqueId = IssuerUniqueId;
                        tbsCertificate.SubjectUniqueId = SubjectUniqueId;
                        tbsCertificate.Extensions = Extensions;

                        // create x509
                        _X509 = new X509.Certificate {
                            TbsCertificate = tbsCertificate,
                            SignatureAlgorithm = SignatureAlgorithm,
                            Signature = key.Sign(tbsCertificate.ToAsn1().GetBytes(), SignatureAlgorithm)
                        };
                    }
                }
            }
            return _X509;
        }

        /// <summary>
        /// Rebuilds the field values from a parsed X.509 object. A null tbs part, mismatched
        /// algorithms, a missing public key or missing validity returns null.
        /// </summary>
        internal static TC FromX509<TC, TF>(X509.Certificate x509Certificate, TC certificate) 
            where TC : Certificate<TC, TF>
            where TF : Fingerprint
        {

            // convert bytes
            if (x509Certificate == null) {
                return null;
            }
            var signature = x509Certificate.Signature;
            var tbsCertificate = x509Certificate.TbsCertificate;
            if (tbsCertificate == null) {
                return null;
            }
            // The outer signature algorithm must equal the one inside the signed part; otherwise
            // the input is rejected.
            if (!AlgorithmIdentifier.AreEqual(x509Certificate.SignatureAlgorithm, tbsCertificate.SignatureAlgorithm)) {
                return null;
            }
            var publicKeyInfo = tbsCertificate.SubjectPublicKeyInfo;
            if (publicKeyInfo == null || publicKeyInfo.SubjectPublicKey == null) {
                return null;
            }

            // attempt to parse public key
            AsymmetricKey key = null;
            // The key is parsed only when a signature is present. Without one, Key is set to null
            // and ToX509 could not re-sign.
            if (signature != null) {
                key = AsymmetricKey.FromSubjectPublicKeyInfo(publicKeyInfo);
                // Without source ASN.1 the tbs part is re-encoded for the verify call. With it,
                // the original source bytes are used.
                if (tbsCertificate.SourceAsn == null) {
                    if (!key.Verify(tbsCertificate.ToAsn1().GetBytes(), signature, x509Certificate.SignatureAlgorithm)) {

                        // one exception: fetched certificates, which we do not require strict signature verification on
                    }
                }
                else {

                    // verify using asn1 that generated these bytes
                    var tbsSource = tbsCertificate.SourceAsn.SourceData;

                    // tbsSource may include the trailing 0 indicating the unused bits we don't support.  
                    // Produce a version of tbsCertificate that includes ToAsn1.SourceData
                    var tbsBytes = tbsCertificate.ToAsn1().GetBuffer();
                    // A re-encoding that differs from the input is only logged, with both hex
                    // forms; parsing continues.
                    if (!tbsSource.SequenceEquals(tbsBytes))
                    {
                        Log.Warn(string.Format("Certificate ASN.1 input does not match certificate ASN.1 output." +
                                               "\nINPUT: {0}" +
                                               "\nOUTPUT: {1}", tbsSource.ToHexString(), tbsBytes.ToHexString()));
                    }

                    if (!key.Verify(tbsSource.ToArray(), signature, x509Certificate.SignatureAlgorithm)) {
                        // one exception: fetched certificates, which we do not require strict signature verification on
                    }
                }
            }
            if (tbsCertificate.Validity == null) {
                return null;
            }

            // Fields are filled through the setters before `_X509` is assigned, because assigning
            // `_X509` first would seal the certificate and make these setters throw.
            certificate.SignatureAlgorithm = x509Certificate.SignatureAlgorithm;
            certificate.SerialNumber = tbsCertificate.SerialNumber;
            certificate.EffectiveDate = tbsCertificate.Validity.NotBefore.Value;
            certificate.ExpirationDate = tbsCertificate.Validity.NotAfter.Value;
            certificate.IssuerName = GetCommonName(tbsCertificate.Issuer);
            certificate.SubjectName = GetCommonName(tbsCertificate.Subject);
            certificate.IssuerUniqueId = tbsCertificate.IssuerUniqueId;
            certificate.SubjectUniqueId = tbsCertificate.SubjectUniqueId;
            certificate.Extensions = tbsCertificate.Extensions;
            certificate.Key = key;
            // Assigning the parsed object seals the certificate, so a parsed certificate is
            // read-only until Regenerate.
            certificate._X509 = x509Certificate;

            return certificate;
        }

        /// <summary>
        /// Returns the first common name found in the name, or null when the name or its
        /// common-name attribute is absent.
        /// </summary>
        private static string GetCommonName(Name name) {
            if (name == null) { return null; }
            var attribute = name.GetAttribute(AttributeType.CommonName);
            if (attribute == null) { return null; }
            return attribute.AttributeValueAsString();
        }

        #endregion

        #region Generate

        /// <summary>
        /// Used for issuer and subject when no name, or a null name, is supplied.
        /// </summary>
        const string DefaultName = "IceLink";
        /// <summary>
        /// Back-dating the effective date by 864000 seconds (ten days at 86400 per day) means that
        /// small clock differences between peers do not make a new certificate appear not yet
        /// valid.
        /// </summary>
        const int DefaultEffectiveSeconds = -864000; // ten days
        const int DefaultExpirationSeconds = 864000; // ten days
        const int SecondsInDay = 86400;

        /// <summary>
        /// Builds a replacement with the same issuer and subject names and a freshly created key of
        /// the old key's type.
        /// </summary>
        internal static TC GenerateCertificateFromOldCertificate<TC, TF>(TC oldCertificate, TC certificate)
            where TC : Certificate<TC, TF>
            where TF : Fingerprint 
        {
            return GenerateCertificate<TC, TF>(oldCertificate.IssuerName, oldCertificate.SubjectName, AsymmetricKey.CreateKey(oldCertificate.Key.Type), certificate);
        }

        internal static TC GenerateCertificateFromOldCertificate<TC, TF>(TC oldCertificate, DateTime expirationDate, TC certificate)
            where TC : Certificate<TC, TF>
            where TF : Fingerprint 
        {
            return GenerateCertificate<TC, TF>(oldCertificate.IssuerName, oldCertificate.SubjectName, expirationDate, AsymmetricKey.CreateKey(oldCertificate.Key.Type), certificate);
        }

        /// <summary>
        /// The overloads chain down to the five-argument form: a missing name becomes DefaultName,
        /// one name fills both issuer and subject, and a missing expiry becomes now plus ten days.
        /// </summary>
        internal static TC GenerateCertificate<TC, TF>(AsymmetricKey key, TC certificate)
            where TC : Certificate<TC, TF>
            where TF : Fingerprint 
        {
            return GenerateCertificate<TC, TF>(DefaultName, key, certificate);
        }

        internal static TC GenerateCertificate<TC, TF>(string name, AsymmetricKey key, TC certificate)
            where TC : Certificate<TC, TF>
            where TF : Fingerprint 
        {
            return GenerateCertificate<TC, TF>(name, name, key, certificate);
        }

        internal static TC GenerateCertificate<TC, TF>(string issuerName, string subjectName, AsymmetricKey key, TC certificate)
            where TC : Certificate<TC, TF>
            where TF : Fingerprint 
        {
            var now = DateTime.UtcNow;
            var expirationDate = now.AddSeconds(DefaultExpirationSeconds);
            return GenerateCertificate<TC, TF>(issuerName, subjectName, expirationDate, key, certificate);
        }

        /// <summary>
        /// Checks the key, then fills the unsealed certificate. Nothing is signed or encoded here;
        /// that happens on the first GetBytes.
        /// </summary>
        internal static TC GenerateCertificate<TC, TF>(string issuerName, string subjectName, DateTime expirationDate, AsymmetricKey key, TC certificate)
            where TC : Certificate<TC, TF>
            where TF : Fingerprint 
        {
            var now = DateTime.UtcNow;
            if (key == null) {
                throw new Exception("Key cannot be null.");
            }
            if (!key.HasPublic()) {
                throw new Exception("Key is missing public details.");
            }
            if (!key.HasPrivate()) {
                throw new Exception("Key is missing private details.");
            }
            // Null names fall back to DefaultName, but an empty string is kept as given.
            certificate.IssuerName = issuerName ?? DefaultName;
            certificate.SubjectName = subjectName ?? DefaultName;
            certificate.EffectiveDate = now.AddSeconds(DefaultEffectiveSeconds);
            certificate.ExpirationDate = expirationDate;
            // A random 32-bit serial number is stored as 4 bytes, the same scheme Regenerate uses.
            int serialNumber = LockedRandomizer.Next();
            certificate.SerialNumber = Binary.ToBytes32(serialNumber, false);
            // The key supplies its own preferred signature algorithm, which ToX509 later uses for
            // both algorithm fields and for signing.
            certificate.SignatureAlgorithm = key.GetPreferredSignatureAlgorithm();
            certificate.Key = key;
            return certificate;
        }

        #endregion

        #region X509Certificate2

        /// <summary>
        /// Converts the certificate to an X509Certificate2 object.
        /// </summary>
        /// <returns>
        /// The X509 certificate 2.
        /// </returns>
        public X509Certificate2 ToX509Certificate2() {

            // get bytes
            var bytes = GetBytes();
            // The public certificate is loaded from the encoded bytes, which seals this instance
            // if it was not sealed already.
            var cert = new X509Certificate2(bytes);

            // add private key?
            var key = Key;
            // The private key is attached only for RSA keys that hold private data. Public-only
            // keys produce a certificate with no private key.
            if (key != null && key.HasPrivate()) {
                if (key.Type == AsymmetricKeyType.Rsa) {
                    var rsaKey = (RsaKey)key;
                    using (var rsa = new System.Security.Cryptography.RSACryptoServiceProvider()) {
                        rsa.ImportParameters(new System.Security.Cryptography.RSAParameters {
                            Modulus = rsaKey.Modulus,
                            Exponent = rsaKey.PublicExponent,
                            D = rsaKey.PrivateExponent,
                            P = rsaKey.Prime1,
                            Q = rsaKey.Prime2,
                            DP = rsaKey.Exponent1,
                            DQ = rsaKey.Exponent2,
                            InverseQ = rsaKey.Coefficient
                        });
                        var providerId = 1; // PROV_RSA_FULL
                        var providerName = "Microsoft Strong Cryptographic Provider";
                        // A new GUID gives each export its own key container name, so repeated
                        // calls do not overwrite one another's keys.
                        var keyContainerName = Guid.NewGuid().ToString();
                        var cp = new System.Security.Cryptography.CspParameters(providerId, providerName, keyContainerName);
                        var rsa2 = new System.Security.Cryptography.RSACryptoServiceProvider(cp);
                        // The parameters are imported into a temporary provider and then moved as
                        // a private CSP blob into the provider bound to the named container. The
                        // temporary provider is disposed, and the container-bound one is kept by
                        // the returned certificate.
                        rsa2.ImportCspBlob(rsa.ExportCspBlob(true));
                        cert.PrivateKey = rsa2;
                    }
                }
                else if (key.Type == AsymmetricKeyType.Ecdsa) {
                    var ecdsaKey = (EcdsaKey)key;
                    // Any ECDSA key with private data makes this method throw instead of returning
                    // a certificate.
                    throw new Exception("ECDSA is not supported.");
                }
            }

            return cert;
        }

        #endregion

        #region X509Certificate2

        /// <summary>
        /// Copies only an RSA private key from the platform certificate into Key. The other fields
        /// of `certificate` are not read from it, and the Key setter throws if the instance is
        /// already sealed.
        /// </summary>
        internal static TC FromX509Certificate2<TC, TF>(X509Certificate2 x509Certificate2, TC certificate)
            where TC : Certificate<TC, TF>
            where TF : Fingerprint
        {
            var privateKey = x509Certificate2.PrivateKey;
            if (privateKey != null && privateKey is System.Security.Cryptography.RSACryptoServiceProvider) {
                // Passing true requests the private parameters, which the platform refuses when
                // the key is not exportable.
                var parameters = ((System.Security.Cryptography.RSACryptoServiceProvider)privateKey).ExportParameters(true);
                certificate.Key = new RsaKey {
                    Modulus = parameters.Modulus,
                    PublicExponent = parameters.Exponent,
                    PrivateExponent = parameters.D,
                    Prime1 = parameters.P,
                    Prime2 = parameters.Q,
                    Exponent1 = parameters.DP,
                    Exponent2 = parameters.DQ,
                    Coefficient = parameters.InverseQ
                };
            }
            return certificate;
        }

        #endregion

        #region Helpers

        /// <summary>
        /// The shared guard behind every sealed setter. It throws with the caller-supplied message
        /// once `_X509` is set.
        /// </summary>
        private void CheckIfSealed(string error) {
            if (IsSealed) {
                throw new Exception(error);
            }
        }

        #endregion
    }
}
