/*
 * Key types and helpers for certificate signing: AsymmetricKey is the common base, with EcdsaKey
 * shown here and RSA keys built by RsaCrypto. FromSubjectPublicKeyInfo picks the key type from the
 * algorithm of a certificate's public key, and EcdsaKey.ToSubjectPublicKeyInfo writes the reverse
 * form. RsaCrypto does key generation and PKCS #1 v1.5 signing and checking through BouncyCastle,
 * turning the key's big-endian byte arrays into positive BigIntegers on each call. RsaPublicKey
 * and RsaPrivateKey convert between those values and ASN.1 sequences, and MD5Managed adapts
 * BouncyCastle's MD5 digest to the .NET HashAlgorithm pipeline.
 */
using System;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Digests;
using Org.BouncyCastle.Crypto.Generators;
using Org.BouncyCastle.Crypto.Parameters;
using Org.BouncyCastle.Crypto.Signers;
using Org.BouncyCastle.Math;
using Org.BouncyCastle.Security;
using VALMEBEX.IceLink.Asn1;
using VALMEBEX.IceLink.X509;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// A public/private key pair of a certificate (RSA or ECDSA).
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public abstract class AsymmetricKey
    {
        public abstract AsymmetricKeyType Type { get; }

        public abstract bool HasPublic();

        public abstract bool HasPrivate();

        /// <summary>
        /// Makes a fresh key of the same kind; for ECDSA the curve is kept.
        /// </summary>
        internal abstract AsymmetricKey Regenerate();

        /// <summary>
        /// The only signature algorithm the ECDSA Sign and Verify accept; they throw for any other.
        /// </summary>
        internal abstract AlgorithmIdentifier GetPreferredSignatureAlgorithm();

        internal abstract byte[] Sign(byte[] data, AlgorithmIdentifier algorithm);

        internal abstract bool Verify(byte[] data, byte[] signature, AlgorithmIdentifier algorithm);

        internal abstract SubjectPublicKeyInfo ToSubjectPublicKeyInfo();

        /// <summary>
        /// A new key: RSA of 2048 bits, or ECDSA on the default curve.
        /// </summary>
        public static AsymmetricKey CreateKey(AsymmetricKeyType type)
        {
            // Any type other than Rsa produces an ECDSA key.
            if (type == AsymmetricKeyType.Rsa)
            {
                return RsaCrypto.CreateKey(2048);
            }
            return EcdsaCrypto.CreateKey();
        }

        /// <summary>
        /// The public key of a certificate; null for an algorithm that is not RSA or EC.
        /// </summary>
        internal static AsymmetricKey FromSubjectPublicKeyInfo(SubjectPublicKeyInfo info)
        {
            // A missing algorithm gives null rather than an exception.
            if (info.Algorithm == null)
            {
                return null;
            }
            // RSA keys are parsed from the subject public key bytes by RsaKey.ParseBytes.
            if (info.Algorithm.Algorithm == AlgorithmIdentifier.RsaEncryptionOid)
            {
                return RsaKey.ParseBytes(info.SubjectPublicKey);
            }
            // Only named-curve EC keys are accepted: non-OID parameters fall through to null,
            // while a named curve that GetNamedCurve does not know throws instead of returning
            // null.
            if (info.Algorithm.Algorithm == AlgorithmIdentifier.EcPublicKeyOid && info.Algorithm.Parameters is ObjectIdentifier)
            {
                // the point is uncompressed: 0x04, then X and Y
                byte[] point = info.SubjectPublicKey;
                // Dropping the leading byte leaves X followed by Y; a 65-byte point on P-256
                // becomes the 64 bytes EcdsaKey keeps.
                return new EcdsaKey
                {
                    NamedCurve = EcdsaKey.GetNamedCurve(((ObjectIdentifier)info.Algorithm.Parameters).Value),
                    PublicKey = BitAssistant.SubArray(point, 1, point.Length - 1)
                };
            }
            return null;
        }
    }

    /// <summary>
    /// An ECDSA key: the private scalar and the public point as X then Y, each the width of the field.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class EcdsaKey : AsymmetricKey
    {
        public EcdsaNamedCurve NamedCurve { get; set; }

        public byte[] PrivateKey { get; set; }

        public byte[] PublicKey { get; set; }

        public override AsymmetricKeyType Type
        {
            get { return AsymmetricKeyType.Ecdsa; }
        }

        public override bool HasPublic()
        {
            return PublicKey != null;
        }

        public override bool HasPrivate()
        {
            // A private key counts only when the public point is also present.
            return HasPublic() && PrivateKey != null;
        }

        internal override AsymmetricKey Regenerate()
        {
            // Keeps NamedCurve, so the new key pairs with the same signature algorithm.
            return EcdsaCrypto.CreateKey(NamedCurve);
        }

        /// <summary>
        /// The ECDSA signature whose hash matches the curve (SHA-256, SHA-384, SHA-512).
        /// </summary>
        internal override AlgorithmIdentifier GetPreferredSignatureAlgorithm()
        {
            // P-256, and any curve value other than P384 and P521, maps to SHA-256.
            if (NamedCurve == EcdsaNamedCurve.P384)
            {
                return AlgorithmIdentifier.EcdsaWithSha384;
            }
            if (NamedCurve == EcdsaNamedCurve.P521)
            {
                return AlgorithmIdentifier.EcdsaWithSha512;
            }
            return AlgorithmIdentifier.EcdsaWithSha256;
        }

        internal override byte[] Sign(byte[] data, AlgorithmIdentifier algorithm)
        {
            // Only the curve's preferred algorithm is accepted: a P-256 key asked to sign with
            // ECDSA-with-SHA384 throws instead of signing.
            if (!AlgorithmIdentifier.AlgorithmsAreEqual(algorithm, GetPreferredSignatureAlgorithm()))
            {
                throw new Exception("Unsupported signature algorithm.");
            }
            return EcdsaCrypto.Sign(data, this);
        }

        internal override bool Verify(byte[] data, byte[] signature, AlgorithmIdentifier algorithm)
        {
            // A mismatched algorithm throws here too rather than returning false.
            if (!AlgorithmIdentifier.AlgorithmsAreEqual(algorithm, GetPreferredSignatureAlgorithm()))
            {
                throw new Exception("Unsupported signature algorithm.");
            }
            return EcdsaCrypto.Verify(data, signature, this);
        }

        internal override SubjectPublicKeyInfo ToSubjectPublicKeyInfo()
        {
            // Puts the 0x04 prefix back: a 64-byte PublicKey gives a 65-byte point, the inverse of
            // FromSubjectPublicKeyInfo.
            var point = new byte[PublicKey.Length + 1];
            point[0] = 0x04;
            BitAssistant.Copy(PublicKey, 0, point, 1, PublicKey.Length);
            return new SubjectPublicKeyInfo
            {
                Algorithm = AlgorithmIdentifier.GetEcPublicKey(GetNamedCurveOid(NamedCurve)),
                SubjectPublicKey = point
            };
        }

        /// <summary>
        /// Named-curve OIDs for P-384 and P-521; every other value, P256 included, falls back to
        /// the P-256 OID.
        /// </summary>
        internal static string GetNamedCurveOid(EcdsaNamedCurve namedCurve)
        {
            if (namedCurve == EcdsaNamedCurve.P384)
            {
                return "1.3.132.0.34";
            }
            if (namedCurve == EcdsaNamedCurve.P521)
            {
                return "1.3.132.0.35";
            }
            return "1.2.840.10045.3.1.7";
        }

        /// <summary>
        /// The reverse lookup is matched against GetNamedCurveOid so the two stay in step; an
        /// unknown OID throws.
        /// </summary>
        internal static EcdsaNamedCurve GetNamedCurve(string oid)
        {
            if (oid == GetNamedCurveOid(EcdsaNamedCurve.P384))
            {
                return EcdsaNamedCurve.P384;
            }
            if (oid == GetNamedCurveOid(EcdsaNamedCurve.P521))
            {
                return EcdsaNamedCurve.P521;
            }
            if (oid == GetNamedCurveOid(EcdsaNamedCurve.P256))
            {
                return EcdsaNamedCurve.P256;
            }
            throw new Exception("Unsupported named curve.");
        }
    }

    /// <summary>
    /// RSA key creation and PKCS #1 v1.5 signatures, through BouncyCastle.
    /// </summary>
    internal class RsaCrypto
    {
        public static RsaKey CreateKey(int size)
        {
            var generator = new RsaKeyPairGenerator();
            // Public exponent 65537 and a prime certainty of 25 for BouncyCastle's primality
            // tests; size is the modulus length in bits.
            generator.Init(new RsaKeyGenerationParameters(BigInteger.ValueOf(65537), new SecureRandom(), size, 25));
            // The private half comes in CRT form, which carries every value RsaKey stores.
            var key = (RsaPrivateCrtKeyParameters)generator.GenerateKeyPair().Private;
            // ToByteArrayUnsigned drops any leading sign byte, so each value is kept as a plain
            // big-endian magnitude.
            return new RsaKey
            {
                Modulus = key.Modulus.ToByteArrayUnsigned(),
                PublicExponent = key.PublicExponent.ToByteArrayUnsigned(),
                PrivateExponent = key.Exponent.ToByteArrayUnsigned(),
                Prime1 = key.P.ToByteArrayUnsigned(),
                Prime2 = key.Q.ToByteArrayUnsigned(),
                Exponent1 = key.DP.ToByteArrayUnsigned(),
                Exponent2 = key.DQ.ToByteArrayUnsigned(),
                Coefficient = key.QInv.ToByteArrayUnsigned()
            };
        }

        public static byte[] SignSha1(byte[] data, RsaKey key)
        {
            return Sign(data, key, new Sha1Digest());
        }

        public static byte[] SignSha256(byte[] data, RsaKey key)
        {
            return Sign(data, key, new Sha256Digest());
        }

        public static bool VerifySha1(byte[] data, byte[] signature, RsaKey key)
        {
            return Verify(data, signature, key, new Sha1Digest());
        }

        public static bool VerifySha256(byte[] data, byte[] signature, RsaKey key)
        {
            return Verify(data, signature, key, new Sha256Digest());
        }

        /// <summary>
        /// RsaDigestSigner hashes with the given digest and wraps the hash in a PKCS #1 v1.5
        /// DigestInfo; callers pass a fresh digest each time, so no hash state carries over.
        /// </summary>
        private static byte[] Sign(byte[] data, RsaKey key, IDigest digest)
        {
            var signer = new RsaDigestSigner(digest);
            // The sign argument 1 makes each byte array read as a positive number even when its
            // top bit is set.
            signer.Init(true, new RsaPrivateCrtKeyParameters(
                new BigInteger(1, key.Modulus), new BigInteger(1, key.PublicExponent), new BigInteger(1, key.PrivateExponent),
                new BigInteger(1, key.Prime1), new BigInteger(1, key.Prime2), new BigInteger(1, key.Exponent1),
                new BigInteger(1, key.Exponent2), new BigInteger(1, key.Coefficient)));
            signer.BlockUpdate(data, 0, data.Length);
            return signer.GenerateSignature();
        }

        private static bool Verify(byte[] data, byte[] signature, RsaKey key, IDigest digest)
        {
            var signer = new RsaDigestSigner(digest);
            // Only modulus and public exponent are used, so a key without private values can check
            // signatures.
            signer.Init(false, new RsaKeyParameters(false, new BigInteger(1, key.Modulus), new BigInteger(1, key.PublicExponent)));
            signer.BlockUpdate(data, 0, data.Length);
            return signer.VerifySignature(signature);
        }
    }

    /// <summary>
    /// RSAPublicKey (RFC 8017 appendix A.1.1): modulus and public exponent.
    /// </summary>
    internal class RsaPublicKey
    {
        public byte[] Modulus { get; set; }

        public byte[] Exponent { get; set; }

        public RsaPublicKey()
        {
        }

        public RsaPublicKey(byte[] modulus, byte[] exponent)
        {
            Modulus = modulus;
            Exponent = exponent;
        }

        public Sequence ToAsn1()
        {
            // Modulus first, then exponent, the order RSAPublicKey defines.
            return new Sequence(new Any[] { new Integer(Modulus), new Integer(Exponent) });
        }

        public static RsaPublicKey FromAsn1(Sequence sequence)
        {
            // Too few or non-integer values give null rather than an exception; values after the
            // second are ignored.
            if (sequence.Values.Length < 2 || !(sequence.Values[0] is Integer) || !(sequence.Values[1] is Integer))
            {
                return null;
            }
            return new RsaPublicKey(((Integer)sequence.Values[0]).Value, ((Integer)sequence.Values[1]).Value);
        }
    }

    /// <summary>
    /// RSAPrivateKey (RFC 8017 appendix A.1.2): version 0, then the eight key values.
    /// </summary>
    internal class RsaPrivateKey
    {
        public byte[] Modulus { get; set; }
        public byte[] PublicExponent { get; set; }
        public byte[] PrivateExponent { get; set; }
        public byte[] Prime1 { get; set; }
        public byte[] Prime2 { get; set; }
        public byte[] Exponent1 { get; set; }
        public byte[] Exponent2 { get; set; }
        public byte[] Coefficient { get; set; }

        public Sequence ToAsn1()
        {
            // The leading version 0 marks the two-prime form.
            return new Sequence(new Any[] {
                new Integer(0), new Integer(Modulus), new Integer(PublicExponent), new Integer(PrivateExponent),
                new Integer(Prime1), new Integer(Prime2), new Integer(Exponent1), new Integer(Exponent2), new Integer(Coefficient)
            });
        }

        public static RsaPrivateKey FromAsn1(Sequence sequence)
        {
            // Needs nine integers; the version in the first slot is read but not checked, and
            // entries after the ninth are ignored.
            if (sequence.Values.Length < 9)
            {
                return null;
            }
            var values = new byte[9][];
            for (int i = 0; i < 9; i++)
            {
                var integer = sequence.Values[i] as Integer;
                if (integer == null)
                {
                    return null;
                }
                values[i] = integer.Value;
            }
            return new RsaPrivateKey
            {
                Modulus = values[1],
                PublicExponent = values[2],
                PrivateExponent = values[3],
                Prime1 = values[4],
                Prime2 = values[5],
                Exponent1 = values[6],
                Exponent2 = values[7],
                Coefficient = values[8]
            };
        }
    }

    /// <summary>
    /// MD5 (RFC 1321) computed in managed code, through BouncyCastle's digest.
    /// </summary>
    internal class MD5Managed : System.Security.Cryptography.HashAlgorithm
    {
        /// <summary>
        /// One digest per instance, so an instance must not hash two inputs at once.
        /// </summary>
        private MD5Digest _Digest = new MD5Digest();

        public MD5Managed()
        {
            // HashSizeValue is in bits: 128 bits matches the 16 bytes HashFinal returns.
            HashSizeValue = 128;
        }

        public override void Initialize()
        {
            // Resets the digest so the instance can start a new hash.
            _Digest.Reset();
        }

        protected override void HashCore(byte[] array, int ibStart, int cbSize)
        {
            // HashAlgorithm may call this many times for one input, and each call feeds its range
            // into the running digest.
            _Digest.BlockUpdate(array, ibStart, cbSize);
        }

        protected override byte[] HashFinal()
        {
            var hash = new byte[_Digest.GetDigestSize()];
            // DoFinal writes the 16 bytes and also resets the BouncyCastle digest, so the next
            // hash starts from a clean state.
            _Digest.DoFinal(hash, 0);
            return hash;
        }
    }
}
