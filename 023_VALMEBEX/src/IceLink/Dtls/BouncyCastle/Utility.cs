/*
 * Static helpers that turn this library's certificate, key and cipher suite types into
 * BouncyCastle TLS equivalents for the DTLS server, plus a lookup for a signature and hash pair.
 * The key helpers return null and the cipher suite conversion returns -1 when the input is of a
 * kind they do not handle.
 */
using Org.BouncyCastle.Security;
using Org.BouncyCastle.Crypto.Parameters;
using Org.BouncyCastle.Math;
using System.Collections;
using Org.BouncyCastle.Crypto.Tls;
using System;
using Org.BouncyCastle.Crypto;

namespace VALMEBEX.IceLink.Dtls.BouncyCastle
{
    internal class Utility
    {
        /// <summary>
        /// Returns the first entry whose signature matches, keeping the list's order; null for a
        /// null list or no match.
        /// </summary>
        internal static SignatureAndHashAlgorithm GetSignatureAndHashAlgorithm(IList supportedSignatureAndHashAlgorithms, byte signatureAlgorithm)
        {
            if (supportedSignatureAndHashAlgorithms != null)
            {
                foreach (SignatureAndHashAlgorithm item in supportedSignatureAndHashAlgorithms)
                {
                    if (item.Signature == signatureAlgorithm)
                    {
                        return item;
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// Wraps the DER certificate in the TLS Certificate message layout that Certificate.Parse
        /// reads: a 3-byte length for the whole list, then one entry with its own 3-byte length.
        /// For an 800-byte certificate the list length is 803 and the entry length 800.
        /// </summary>
        internal static Certificate GetCertificate(DtlsCertificate certificate)
        {
            byte[] certificateBytes = certificate.GetBytes();

            using (System.IO.MemoryStream ms = new System.IO.MemoryStream())
            {
                // Certificate Length
                int len = certificateBytes.Length;
                TlsUtilities.WriteUint24(len + 3, ms);

                // Certificate Structure
                TlsUtilities.WriteUint24(len, ms);

                // Certificate
                ms.Write(certificateBytes, 0, certificateBytes.Length);

                // Rewinds so Parse starts at the first length byte.
                ms.Seek(0L, System.IO.SeekOrigin.Begin);

                return Certificate.Parse(ms);
            }
        }

        /// <summary>
        /// The sign argument 1 makes each BigInteger read its bytes as an unsigned big-endian
        /// value, so a leading byte of 0x80 or more is not taken as negative. Returns null for any
        /// other key type.
        /// </summary>
        internal static AsymmetricKeyParameter GetRsaPrivateKey(DtlsCertificate certificate)
        {
            AsymmetricKey key = certificate.Key;
            if (key.Type == AsymmetricKeyType.Rsa)
            {
                RsaKey rsaKey = (RsaKey)key;
                RsaPrivateCrtKeyParameters rsaKeyParams = new RsaPrivateCrtKeyParameters(
                    new BigInteger(1, rsaKey.Modulus),
                    new BigInteger(1, rsaKey.PublicExponent),
                    new BigInteger(1, rsaKey.PrivateExponent),
                    new BigInteger(1, rsaKey.Prime1),
                    new BigInteger(1, rsaKey.Prime2),
                    new BigInteger(1, rsaKey.Exponent1),
                    new BigInteger(1, rsaKey.Exponent2),
                    new BigInteger(1, rsaKey.Coefficient));

                return rsaKeyParams;
            }
            return null;
        }

        /// <summary>
        /// Returns null for keys that are not ECDSA.
        /// </summary>
        internal static AsymmetricKeyParameter GetEcdsaPrivateKey(DtlsCertificate certificate)
        {
            AsymmetricKey key = certificate.Key;
            if (key.Type == AsymmetricKeyType.Ecdsa)
            {
                return global::VALMEBEX.IceLink.BouncyCastle.EcdsaCrypto.GetPrivateKeyParameters((EcdsaKey)key);
            }
            return null;
        }

        /// <summary>
        /// Maps each named suite to its numeric TLS cipher suite code; any other value gives -1,
        /// which GetCipherSuites places in its list unchanged.
        /// </summary>
        internal static int ConvertCipherSuite(DtlsCipherSuite cipherSuite)
        {
            if (cipherSuite == DtlsCipherSuite.RsaAes128Sha)
            {
                return 47;
            }
            else if (cipherSuite == DtlsCipherSuite.EcdheRsaAes128Sha)
            {
                return 49171;
            }
            else if (cipherSuite == DtlsCipherSuite.EcdheEcdsaAes128Sha)
            {
                return 49161;
            }
            else if (cipherSuite == DtlsCipherSuite.RsaAes128GcmSha256)
            {
                return 156;
            }
            else if (cipherSuite == DtlsCipherSuite.EcdheRsaAes128GcmSha256)
            {
                return 49199;
            }
            else if (cipherSuite == DtlsCipherSuite.EcdheEcdsaAes128GcmSha256)
            {
                return 49195;
            }
            else if (cipherSuite == DtlsCipherSuite.RsaAes128CbcSha256)
            {
                return 60;
            }
            else if (cipherSuite == DtlsCipherSuite.EcdheRsaAes128CbcSha256)
            {
                return 49191;
            }
            else if (cipherSuite == DtlsCipherSuite.EcdheEcdsaAes128CbcSha256)
            {
                return 49187;
            }
            return -1;
        }
    }
}
