/*
 * Creates ECDSA keys on the NIST P-256, P-384 and P-521 curves, and signs and verifies data with
 * them, using BouncyCastle. Keys travel as an EcdsaKey that holds raw bytes and a curve tag.
 * CreateKey writes the private scalar and the public point's X and Y as fixed-width byte strings,
 * and GetPrivateKeyParameters and GetPublicKeyParameters rebuild BouncyCastle parameters from
 * those bytes. Sign and Verify pair ECDSA with a hash chosen from the curve, so both sides must
 * carry the same curve tag. Any other curve value throws.
 */
using System;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Digests;
using Org.BouncyCastle.Crypto.Generators;
using Org.BouncyCastle.Crypto.Parameters;
using Org.BouncyCastle.Crypto.Signers;
using Org.BouncyCastle.Math;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.Asn1.Nist;
using Org.BouncyCastle.Asn1.X9;

namespace VALMEBEX.IceLink.BouncyCastle
{
	internal class EcdsaCrypto
	{
		public static EcdsaKey CreateKey(EcdsaNamedCurve namedCurve)
		{
			// create key
			ECKeyPairGenerator keyPairGenerator = new ECKeyPairGenerator();
			ECDomainParameters domainParameters = GetDomainParameters(namedCurve);
			// A new SecureRandom supplies the randomness for each generated key pair.
			keyPairGenerator.Init(new ECKeyGenerationParameters(domainParameters, new SecureRandom()));
			AsymmetricCipherKeyPair keyPair = keyPairGenerator.GenerateKeyPair();

			// extract private key
			ECPrivateKeyParameters privateKeyParameters = (ECPrivateKeyParameters)keyPair.Private;
			// The scalar goes through the curve's field encoding, which gives a big-endian array
			// at the field's byte width; GetPrivateKeyParameters reads it back as an unsigned
			// integer.
			byte[] privateKeyBytes = domainParameters.Curve.FromBigInteger(privateKeyParameters.D).GetEncoded();

			// extract public key
			ECPublicKeyParameters publicKeyParameters = (ECPublicKeyParameters)keyPair.Public;
			byte[] publicKeyX = domainParameters.Curve.FromBigInteger(publicKeyParameters.Q.AffineXCoord.ToBigInteger()).GetEncoded();
			byte[] publicKeyY = domainParameters.Curve.FromBigInteger(publicKeyParameters.Q.AffineYCoord.ToBigInteger()).GetEncoded();
			// The public key is X followed by Y with no prefix byte, so P-256 gives 32 + 32 = 64
			// bytes; GetPublicKeyParameters depends on this equal split.
			byte[] publicKeyBytes = new byte[publicKeyX.Length + publicKeyY.Length];
			BitAssistant.Copy(publicKeyX, 0, publicKeyBytes, 0, publicKeyX.Length);
			BitAssistant.Copy(publicKeyY, 0, publicKeyBytes, publicKeyX.Length, publicKeyY.Length);

			// return key
			return new EcdsaKey()
			{
				PrivateKey = privateKeyBytes,
				NamedCurve = namedCurve,
				PublicKey = publicKeyBytes
			};
		}

		public static byte[] Sign(byte[] data, EcdsaKey privateKey)
		{
			// init
			AsymmetricKeyParameter keyParameters = GetPrivateKeyParameters(privateKey);
			// The hash follows the curve: SHA-256 for P-256, SHA-384 for P-384 and SHA-512 for
			// P-521. Verify picks the digest the same way, so a key with the wrong curve tag fails
			// to verify.
			DsaDigestSigner signer = new DsaDigestSigner(new ECDsaSigner(), GetDigest(privateKey.NamedCurve));

			// sign
			signer.Init(true, keyParameters);
			signer.BlockUpdate(data, 0, data.Length);
			return signer.GenerateSignature();
		}

		public static bool Verify(byte[] data, byte[] signature, EcdsaKey publicKey)
		{
			// init
			AsymmetricKeyParameter keyParameters = GetPublicKeyParameters(publicKey);
			DsaDigestSigner signer = new DsaDigestSigner(new ECDsaSigner(), GetDigest(publicKey.NamedCurve));

			// verify
			signer.Init(false, keyParameters);
			signer.BlockUpdate(data, 0, data.Length);
			return signer.VerifySignature(signature);
		}

		private static IDigest GetDigest(EcdsaNamedCurve namedCurve)
		{
			if (namedCurve == EcdsaNamedCurve.P256)
			{
				return new Sha256Digest();
			}
			else if (namedCurve == EcdsaNamedCurve.P384)
			{
				return new Sha384Digest();
			}
			else if (namedCurve == EcdsaNamedCurve.P521)
			{
				return new Sha512Digest();
			}
			// Reached for any curve value other than the three handled above.
			throw new Exception("Unsupported named curve.");
		}

		internal static ECDomainParameters GetDomainParameters(EcdsaNamedCurve namedCurve)
		{
			X9ECParameters parameters = null;
			if (namedCurve == EcdsaNamedCurve.P256)
			{
				parameters = NistNamedCurves.GetByName("P-256");
			}
			else if (namedCurve == EcdsaNamedCurve.P384)
			{
				parameters = NistNamedCurves.GetByName("P-384");
			}
			else if (namedCurve == EcdsaNamedCurve.P521)
			{
				parameters = NistNamedCurves.GetByName("P-521");
			}
			else
			{
				throw new Exception("Unsupported named curve.");
			}
			return new ECDomainParameters(parameters.Curve, parameters.G, parameters.N, parameters.H);
		}

		internal static AsymmetricKeyParameter GetPrivateKeyParameters(EcdsaKey privateKey)
		{
			// Sign 1 reads the bytes as a positive big-endian number, so leading zero padding does
			// not change the value.
			return new ECPrivateKeyParameters(new BigInteger(1, privateKey.PrivateKey), GetDomainParameters(privateKey.NamedCurve));
		}

		internal static AsymmetricKeyParameter GetPublicKeyParameters(EcdsaKey publicKey)
		{
			// The first half of the bytes is X and the rest is Y; with an odd length, Y gets the
			// extra byte.
			BigInteger x = new BigInteger(1, BitAssistant.SubArray(publicKey.PublicKey, 0, publicKey.PublicKey.Length / 2));
			BigInteger y = new BigInteger(1, BitAssistant.SubArray(publicKey.PublicKey, publicKey.PublicKey.Length / 2));
			ECDomainParameters keyParameters = GetDomainParameters(publicKey.NamedCurve);
			return new ECPublicKeyParameters(keyParameters.Curve.CreatePoint(x, y), keyParameters);
		}
	}
}
