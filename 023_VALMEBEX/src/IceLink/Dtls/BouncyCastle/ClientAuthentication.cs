/*
 * Authenticates the DTLS server by its certificate fingerprint instead of by a certificate chain.
 * The first certificate's DER encoding is hashed with the named algorithm and compared with the
 * expected fingerprint. A match passes the DER bytes to OnRemoteCertificate. When the server asks
 * for a client certificate, the local certificate is offered with its ECDSA key first and its RSA
 * key second.
 */
using System;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Tls;

namespace VALMEBEX.IceLink.Dtls.BouncyCastle
{
	internal class ClientAuthentication : TlsAuthentication
	{
		//
		// Public members.
		//

		public string RemoteFingerprintAlgorithm { get; private set; }
		public string RemoteFingerprint { get; private set; }
		public DtlsCertificate Certificate { get; private set; }
		public Action1<byte[]> OnRemoteCertificate { get; private set; }

		public ClientAuthentication(TlsContext context, DtlsCertificate certificate, string remoteFingerprintAlgorithm, string remoteFingerprint, Action1<byte[]> onRemoteCertificate)
		{
			mContext = context;
			Certificate = certificate;
			RemoteFingerprintAlgorithm = remoteFingerprintAlgorithm;
			RemoteFingerprint = remoteFingerprint;
			OnRemoteCertificate = onRemoteCertificate;
		}

		/// <summary>
		/// Any failure throws a TlsFatalAlert, which aborts the handshake.
		/// </summary>
		public virtual void NotifyServerCertificate(Certificate serverCertificate)
		{
			if (serverCertificate == null)
			{
				throw new TlsFatalAlert(AlertDescription.bad_certificate);
			}

			X509CertificateStructure[] chain = serverCertificate.GetCertificateList();
			if (chain == null || chain.Length == 0)
			{
				throw new TlsFatalAlert(AlertDescription.bad_certificate);
			}

			// Only the leaf certificate is hashed; the rest of the chain is not examined.
			var end = chain[0];
			string fingerprint = null;
			// Names match case-insensitively; any algorithm other than SHA-256 or SHA-1 aborts
			// with access_denied.
			switch (RemoteFingerprintAlgorithm.ToLower())
			{
				case "sha2":
				case "sha256":
				case "sha-256":
					fingerprint = HashContextBase.Compute(HashType.Sha256, DataBuffer.Wrap(end.GetEncoded())).ToHexString();
					break;
				case "sha":
				case "sha1":
				case "sha-1":
					fingerprint = HashContextBase.Compute(HashType.Sha1, DataBuffer.Wrap(end.GetEncoded())).ToHexString();
					break;
				default:
					throw new TlsFatalAlert(AlertDescription.access_denied);
			}

			// The expected value may be colon-separated, so "AB:CD" and the computed "abcd"
			// compare equal once colons are removed and both sides are lowercased.
			if (fingerprint.ToLower() != RemoteFingerprint.Replace(":", "").ToLower())
			{
				throw new TlsFatalAlert(AlertDescription.access_denied);
			}

			byte[] certificateData = null;

			try
			{
				certificateData = end.GetEncoded();
			}
			catch (Exception ex)
			{
				Log.Error("Could not process remote DTLS certificate.", ex);
			}

			if (certificateData != null)
			{
				var onRemoteCertificate = OnRemoteCertificate;
				if (onRemoteCertificate != null)
				{
					onRemoteCertificate(certificateData);
				}
			}
		}

		/// <summary>
		/// Null certificate types means no client certificate is sent. With signature algorithms
		/// listed, it uses a matching one or falls through to RSA, then null; without the list, the
		/// key's default is used.
		/// </summary>
		public virtual TlsCredentials GetClientCredentials(CertificateRequest certificateRequest)
		{
			Log.Debug("Generating DTLS 'client certificate' message.");

			if (certificateRequest.CertificateTypes == null)
			{
				return null;
			}

			var ecdsaPrivateKey = Utility.GetEcdsaPrivateKey(Certificate);
			if (ecdsaPrivateKey != null)
			{
				if (certificateRequest.SupportedSignatureAlgorithms != null)
				{
					var signatureAndHashAlgorithm = Utility.GetSignatureAndHashAlgorithm(certificateRequest.SupportedSignatureAlgorithms, SignatureAlgorithm.ecdsa);
					if (signatureAndHashAlgorithm != null)
					{
						return new DefaultTlsSignerCredentials(mContext, Utility.GetCertificate(Certificate), ecdsaPrivateKey, signatureAndHashAlgorithm);
					}
				}
				else
				{
					return new DefaultTlsSignerCredentials(mContext, Utility.GetCertificate(Certificate), ecdsaPrivateKey);
				}
			}

			var rsaPrivateKey = Utility.GetRsaPrivateKey(Certificate);
			if (rsaPrivateKey != null)
			{
				if (certificateRequest.SupportedSignatureAlgorithms != null)
				{
					var signatureAndHashAlgorithm = Utility.GetSignatureAndHashAlgorithm(certificateRequest.SupportedSignatureAlgorithms, SignatureAlgorithm.rsa);
					if (signatureAndHashAlgorithm != null)
					{
						return new DefaultTlsSignerCredentials(mContext, Utility.GetCertificate(Certificate), rsaPrivateKey, signatureAndHashAlgorithm);
					}
				}
				else
				{
					return new DefaultTlsSignerCredentials(mContext, Utility.GetCertificate(Certificate), rsaPrivateKey);
				}
			}

			return null;
		}

		//
		// Private members.
		//

		private TlsContext mContext;
	}
}
