using System;
using System.Text;

using VALMEBEX.IceLink.Asn1;
using VALMEBEX.IceLink.X509;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Represents an RSA key.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class RsaKey : AsymmetricKey
    {
        /// <summary>
        /// Size.
        /// </summary>
        public int Size
        {
            // Size is the modulus length in bytes times eight, so a 128-byte modulus reports 1024.
            // A leading zero byte in the modulus is counted too.
            get { return Modulus.Length * 8; }
        }

        /// <summary>
        /// Modulus.
        /// </summary>
        public byte[] Modulus { get; set; }

        /// <summary>
        /// Public exponent.
        /// </summary>
        public byte[] PublicExponent { get; set; }

        /// <summary>
        /// Private exponent.
        /// </summary>
        public byte[] PrivateExponent { get; set; }

        /// <summary>
        /// Prime 1.
        /// </summary>
        public byte[] Prime1 { get; set; }

        /// <summary>
        /// Prime 2.
        /// </summary>
        public byte[] Prime2 { get; set; }

        /// <summary>
        /// Exponent 1.
        /// </summary>
        public byte[] Exponent1 { get; set; }

        /// <summary>
        /// Exponent 2.
        /// </summary>
        public byte[] Exponent2 { get; set; }

        /// <summary>
        /// Coefficient.
        /// </summary>
        public byte[] Coefficient { get; set; }

        /// <summary>
        /// Determines if this key contains public key material.
        /// </summary>
        /// <returns>True if this key contains public key material.</returns>
        public override bool HasPublic()
        {
            // Public material needs both the modulus and the public exponent. A key with only one
            // of them counts as neither public nor private.
            return Modulus != null && PublicExponent != null;
        }

        /// <summary>
        /// Determines if this key contains private key material.
        /// </summary>
        /// <returns>True if this key contains private key material.</returns>
        public override bool HasPrivate()
        {
            // Private material needs the full CRT set as well as the public part. If any one of
            // the five CRT values is missing, GetBytes writes the public form only.
            return HasPublic() && PrivateExponent != null && Prime1 != null && Prime2 != null && Exponent1 != null && Exponent2 != null && Coefficient != null;
        }

        /// <summary>
        /// Gets the type of key.
        /// </summary>
        public override AsymmetricKeyType Type
        {
            get { return AsymmetricKeyType.Rsa; }
        }

        internal override AsymmetricKey Regenerate()
        {
            // Regenerate asks for a new key of the same bit size, taken from the Size of this key.
            return RsaCrypto.CreateKey(Size);
        }

        internal override AlgorithmIdentifier GetPreferredSignatureAlgorithm()
        {
            // SHA-1 with RSA is the default here even though Sign and Verify also accept SHA-256.
            return AlgorithmIdentifier.Sha1WithRsaEncryption;
        }

        internal override byte[] Sign(byte[] data, AlgorithmIdentifier algorithm)
        {
                 // Only SHA-1 and SHA-256 with RSA are supported. Any other algorithm identifier
                 // throws rather than falling back.
                 if (AlgorithmIdentifier.AlgorithmsAreEqual(algorithm, AlgorithmIdentifier.Sha1WithRsaEncryption))
                return RsaCrypto.SignSha1(data, this);
            else if (AlgorithmIdentifier.AlgorithmsAreEqual(algorithm, AlgorithmIdentifier.Sha256WithRsaEncryption))
                return RsaCrypto.SignSha256(data, this);
            else
                throw new Exception("Unsupported signature algorithm.");
        }

        internal override bool Verify(byte[] data, byte[] signature, AlgorithmIdentifier algorithm)
        {
                 // Verify accepts the same two algorithms as Sign and throws for any other, so it
                 // does not return false in that case.
                 if (AlgorithmIdentifier.AlgorithmsAreEqual(algorithm, AlgorithmIdentifier.Sha1WithRsaEncryption))
                return RsaCrypto.VerifySha1(data, signature, this);
            else if (AlgorithmIdentifier.AlgorithmsAreEqual(algorithm, AlgorithmIdentifier.Sha256WithRsaEncryption))
                return RsaCrypto.VerifySha256(data, signature, this);
            else
                throw new Exception("Unsupported signature algorithm.");
        }

        internal override SubjectPublicKeyInfo ToSubjectPublicKeyInfo()
        {
            var subjectPublicKeyInfo = new SubjectPublicKeyInfo();
            subjectPublicKeyInfo.Algorithm = AlgorithmIdentifier.GetRsa();
            // The public key in SubjectPublicKeyInfo is the DER encoding of the modulus and
            // exponent sequence. Only public material goes in, even when the key is private.
            subjectPublicKeyInfo.SubjectPublicKey = new RsaPublicKey(Modulus, PublicExponent).ToAsn1().GetBytes();
            return subjectPublicKeyInfo;
        }

        /// <summary>
        /// Gets the underlying bytes.
        /// </summary>
        /// <returns>The underlying bytes.</returns>
        public byte[] GetBytes()
        {
                 // The private form is written only when every private field is present. Otherwise
                 // the output is the two-field public sequence.
                 if (HasPrivate())
                return new RsaPrivateKey() {
                    Modulus = Modulus,
                    PublicExponent = PublicExponent,
                    PrivateExponent = PrivateExponent,
                    Prime1 = Prime1,
                    Prime2 = Prime2,
                    Exponent1 = Exponent1,
                    Exponent2 = Exponent2,
                    Coefficient = Coefficient
                }.ToAsn1().GetBytes();
            else
                return new RsaPublicKey() {
                    Modulus = Modulus,
                    Exponent = PublicExponent
                }.ToAsn1().GetBytes();
        }

        /// <summary>
        /// Parses a set of bytes into an RSA instance.
        /// </summary>
        /// <param name="bytes">The bytes to parse.</param>
        /// <returns>The parsed RSA key.</returns>
        public static RsaKey ParseBytes(byte[] bytes)
        {
            return ParseBuffer(DataBuffer.Wrap(bytes));
        }

        /// <summary>
        /// Parses a set of bytes into an RSA instance.
        /// </summary>
        /// <param name="buffer">The buffer to parse.</param>
        /// <returns>The parsed RSA key.</returns>
        public static RsaKey ParseBuffer(DataBuffer buffer)
        {
            // Input that is not an ASN.1 sequence gives null, not an exception.
            var asn1 = Any.ParseBuffer(buffer) as Sequence;
            if (asn1 != null)
            {
                     // The element count picks the format. Eight or more elements are read as a
                     // private key and two to seven as a public key. A private-size sequence that
                     // fails to parse does not fall back to the public reader.
                     if (asn1.Values.Length >= 8)
                {
                    var key = RsaPrivateKey.FromAsn1(asn1);
                    if (key != null)
                    {
                        return new RsaKey() {
                            Modulus = key.Modulus,
                            PublicExponent = key.PublicExponent,
                            PrivateExponent = key.PrivateExponent,
                            Prime1 = key.Prime1,
                            Prime2 = key.Prime2,
                            Exponent1 = key.Exponent1,
                            Exponent2 = key.Exponent2,
                            Coefficient = key.Coefficient
                        };
                    }
                }
                else if (asn1.Values.Length >= 2)
                {
                    var key = RsaPublicKey.FromAsn1(asn1);
                    if (key != null)
                    {
                        return new RsaKey() {
                            Modulus = key.Modulus,
                            PublicExponent = key.Exponent
                        };
                    }
                }
            }
            // Null covers every failed parse: no sequence, too few elements, or a reader that
            // returned null.
            return null;
        }
    }
}
