/*
 * Runs the server side of a DTLS handshake and the record exchange that follows, on top of the
 * BouncyCastle TLS library, over an in-memory datagram transport. Incoming datagrams enter through
 * Receive, which pushes them into the UdpTransport queue. Open runs the blocking Accept, which
 * pulls from that queue, and afterwards decrypted records are drained to OnDataDecrypted. Outgoing
 * records come back through TransportCallback: during the handshake they are batched into whole
 * flights, and afterwards they go straight to SendCallback. The client's certificate hash must
 * match the expected fingerprint, and a use_srtp profile is negotiated so SRTP keying material can
 * be exported once the handshake completes.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Tls;
using Org.BouncyCastle.Asn1.X509;

namespace VALMEBEX.IceLink.Dtls.BouncyCastle
{
	internal class Server : DefaultTlsServer, IServer
	{
        /// <summary>
        /// Profiles this server accepts, in preference order; when null, use_srtp is neither read
        /// from the client nor sent back.
        /// </summary>
        public int[] SupportedSrtpProtectionProfiles { get; private set; }

        /// <summary>
        /// Profiles offered in the client's use_srtp extension; set only when that list is
        /// non-empty.
        /// </summary>
        public int[] ClientSrtpProtectionProfiles { get; private set; }

        /// <summary>
        /// Stays -1 until a profile shared by both sides is found; GetServerExtensions echoes it
        /// only when it is 0 or more.
        /// </summary>
        public int SelectedSrtpProtectionProfile { get; private set; }

		/// <summary>
		/// Set by Close; once true, outgoing packets and alert callbacks are ignored and Open
		/// reports failure.
		/// </summary>
		public bool Closed { get; private set; }
		public string RemoteFingerprintAlgorithm { get; private set; }
		public DtlsCertificate Certificate { get; private set; }

		public DtlsCipherSuite[] PreferredCipherSuites { get; private set; }

		public DtlsProtocolVersion MinVersion { get; private set; }

		public DtlsProtocolVersion MaxVersion { get; private set; }

		/// <summary>
		/// Raised once the handshake completes, with the exported SRTP keying material.
		/// </summary>
		public Action1<DataBuffer> OnKeyingMaterialAvailable { get; set; }

		/// <summary>
		/// Sized to the transport's receive limit in Open and null until then, so ProcessReceived
		/// does nothing before the handshake finishes.
		/// </summary>
		private byte[] receiveBuffer;

		public string RemoteFingerprint { get; private set; }
		public Action1<DataBuffer> OnDataDecrypted { get; set; }
		/// <summary>
		/// Any setting other than Dtls10 allows DTLS 1.2.
		/// </summary>
		protected override ProtocolVersion MaximumVersion
		{
			get
			{
				if (MaxVersion == DtlsProtocolVersion.Dtls10)
				{
					return ProtocolVersion.DTLSv10;
				}
				return ProtocolVersion.DTLSv12;
			}
		}
		/// <summary>
		/// Only Dtls12 raises the floor to DTLS 1.2; every other setting also accepts DTLS 1.0.
		/// </summary>
		protected override ProtocolVersion MinimumVersion
		{
			get
			{
				if (MinVersion == DtlsProtocolVersion.Dtls12)
				{
					return ProtocolVersion.DTLSv12;
				}
				return ProtocolVersion.DTLSv10;
			}
		}
		public Action1<System.Exception> OnError { get; set; }

		public Action1<byte[]> OnRemoteCertificate { get; private set; }

        /// <summary>
        /// Reads the client's use_srtp offer. A missing or empty offer leaves no profile selected.
        /// A failed match is reported through OnError without stopping the handshake, so the server
        /// hello then carries no use_srtp.
        /// </summary>
        public override void ProcessClientExtensions(IDictionary clientExtensions)
        {
            base.ProcessClientExtensions(clientExtensions);

            if (clientExtensions != null && SupportedSrtpProtectionProfiles != null)
            {
                UseSrtpData useSrtpData = TlsSRTPUtils.GetUseSrtpExtension(clientExtensions);
                if (useSrtpData != null && useSrtpData.ProtectionProfiles != null && useSrtpData.ProtectionProfiles.Length > 0)
                {
                    ClientSrtpProtectionProfiles = useSrtpData.ProtectionProfiles;
                    if (!SelectSrtpProtectionProfile())
                    {
                        var onError = OnError;
                        if (onError != null)
                        {
                            onError(new System.Exception("DTLS server could not select an SRTP protection profile."));
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Walks the server's list in order and, for each entry, scans the client's list, so the
        /// server's preference wins; e.g. server [2, 1] and client [1, 2] selects 2. Returns false
        /// when no value is shared.
        /// </summary>
        private bool SelectSrtpProtectionProfile()
        {
            foreach (int clientProtectionProfile in SupportedSrtpProtectionProfiles)
            {
                foreach (int supportedProtectionProfile in ClientSrtpProtectionProfiles)
                {
                    if (supportedProtectionProfile == clientProtectionProfile)
                    {
                        SelectedSrtpProtectionProfile = supportedProtectionProfile;
                        return true;
                    }
                }
            }

            return false;
        }

        /// <summary>
        /// Adds use_srtp carrying the single chosen profile and an empty MKI value, and only after
        /// a profile was selected.
        /// </summary>
        public override IDictionary GetServerExtensions()
        {
            var serverExtensions = TlsExtensionsUtilities.EnsureExtensionsInitialised(base.GetServerExtensions());

            if (SelectedSrtpProtectionProfile >= 0 && SupportedSrtpProtectionProfiles != null)
            {
                TlsSRTPUtils.AddUseSrtpExtension(serverExtensions, new UseSrtpData(new[] { SelectedSrtpProtectionProfile }, TlsUtilities.EmptyBytes));
            }

            return serverExtensions;
        }

        private static ILog _log = Log.GetLogger(typeof(Server));

		private UdpTransport Transport;

		private ServerProtocol Protocol;

		private DtlsTransport Connection;

		/// <summary>
		/// Serializes Open's first drain with Receive's push-and-drain, so decrypted records are
		/// delivered by one thread at a time.
		/// </summary>
		private object ConnectionLock;

		private Action1<DataBuffer> SendCallback;

		/// <summary>
		/// Outgoing handshake records collected until a full flight is ready, so each flight goes
		/// out in a single SendCallback call.
		/// </summary>
		private List<Message> HandshakeFlight = new List<Message>();

		/// <summary>
		/// The transport's send path is wired to TransportCallback here, before Open, so every
		/// record the library writes passes through the flight batching. remoteFingerprint must be
		/// non-null, since its fields are read directly.
		/// </summary>
		public Server(DtlsCertificate certificate, DtlsCipherSuite[] cipherSuites, DtlsProtocolVersion minVersion, DtlsProtocolVersion maxVersion, DtlsFingerprint remoteFingerprint, int[] protectionProfiles, Action1<byte[]> onRemoteCertificate, Action1<DataBuffer> sendCallback)
		{
			Certificate = certificate;
			PreferredCipherSuites = cipherSuites;
			MinVersion = minVersion;
			MaxVersion = maxVersion;
			RemoteFingerprintAlgorithm = remoteFingerprint.Algorithm;
			RemoteFingerprint = remoteFingerprint.Value;
            SupportedSrtpProtectionProfiles = protectionProfiles;
            SelectedSrtpProtectionProfile = -1;
            OnRemoteCertificate = onRemoteCertificate;
			ConnectionLock = new object();
			SendCallback = sendCallback;
			Transport = new UdpTransport(TransportCallback);
        }

		/// <summary>
		/// Blocks until Accept finishes the handshake or throws, so Receive has to be called from
		/// another thread meanwhile to feed in the client's datagrams. Returns null on success,
		/// otherwise an Error with DtlsKeyExchangeFailed.
		/// </summary>
		public Error Open()
		{
			try
			{
				Protocol = new ServerProtocol();
				// Connection stays null during Accept, which is how TransportCallback tells
				// handshake records from application records.
				Connection = Protocol.Accept(this, Transport);
                
                lock (ConnectionLock)
                {
                    // Records that arrived while Accept was finishing may already be queued, so
                    // they are drained now under the same lock Receive uses.
                    receiveBuffer = new byte[Connection.GetReceiveLimit()];
                    ProcessReceived();
                }

                // If Close ran during the handshake, Open still reports failure.
                if (Closed)
                {
                    return new Error(ErrorCode.DtlsKeyExchangeFailed, new System.Exception("Could not accept DTLS client connection."));
                }

				return null;
			}
			catch (System.Exception ex)
			{
				return new Error(ErrorCode.DtlsKeyExchangeFailed, ex);
			}
		}

		/// <summary>
		/// Sink for every record the protocol writes.
		/// </summary>
		private void TransportCallback(byte[] packet)
		{
			if (!Closed)
			{
				// A flight is complete when the last record is ServerHelloDone, HelloRequest or
				// HelloVerifyRequest, or is a handshake record right after ChangeCipherSpec, which
				// is how the server's Finished follows its cipher change. Other records wait in
				// HandshakeFlight.
				if (Connection == null)
				{
					if (_log.IsDebugEnabled) _log.Debug(String.Format("Sending DTLS packet ({0} bytes).", packet.Length.ToString()));
					// A null parse result adds nothing, but the flight check below still runs on
					// what is already buffered.
					Message[] messages = Message.ParseMultiple(DataBuffer.Wrap(packet));
					if (messages != null)
					{
						foreach (Message msg in messages)
						{
							HandshakeFlight.Add(msg);
						}
					}

					if (HandshakeFlight.Count >= 1)
					{
						Message lastMsg = HandshakeFlight[HandshakeFlight.Count - 1];
						if (lastMsg.ContentType == ContentType.Handshake &&
							(
								lastMsg.HandshakeType == HandshakeType.ServerHelloDone ||
								lastMsg.HandshakeType == HandshakeType.HelloRequest ||
								lastMsg.HandshakeType == HandshakeType.HelloVerifyRequest
							)
						)
						{
							SendHandshakeFlight();
						}
						else if (
							HandshakeFlight.Count >= 2 &&
							HandshakeFlight[HandshakeFlight.Count - 2].ContentType == ContentType.ChangeCipherSpec &&
							lastMsg.ContentType == ContentType.Handshake
						)
						{
							SendHandshakeFlight();
						}
					}
				}
				else
				{
					// After the handshake each record is forwarded on its own.
					SendCallback(DataBuffer.Wrap(packet));
				}
			}
		}

		/// <summary>
		/// Appends the raw bytes of every buffered message onto the first one's buffer, clears the
		/// list, then sends once; both callers reach this only with at least one message buffered.
		/// </summary>
		private void SendHandshakeFlight()
		{
			DataBuffer buffer = HandshakeFlight[0].Raw;
			for (int i = 1; i < HandshakeFlight.Count; i++)
			{
				buffer.Append(HandshakeFlight[i].Raw);
			}
			HandshakeFlight.Clear();
			SendCallback(buffer);
		}

		/// <summary>
		/// Accepts one incoming datagram. Exceptions from the push or the drain are swallowed here,
		/// while decryption failures reach OnError from ProcessReceived.
		/// </summary>
		public void Receive(DataBuffer packet)
		{
			if (Connection == null)
			{
				if (_log.IsDebugEnabled) _log.Debug(String.Format("Received DTLS packet ({0} bytes).", packet.Length.ToString()));
			}
			try
			{
				lock (ConnectionLock)
				{
					// Transport is null after Close, so late datagrams are dropped.
					if (Transport != null)
					{
						Transport.Push(packet);
					}

					ProcessReceived();
				}
			}
			catch (System.Exception)
			{
				// Do nothing.
			}
		}

		/// <summary>
		/// Reads decrypted records with a zero wait until Receive returns -1, passing each
		/// non-empty one to OnDataDecrypted; a zero-length result keeps the loop going.
		/// </summary>
		private void ProcessReceived()
		{
			// Copied to a local so a concurrent Close that nulls Connection cannot change it
			// mid-loop.
			DtlsTransport conn = Connection;
			if (conn != null && receiveBuffer != null) // both need to exist
			{
				try
				{
					int packetLength = 0;
					while (packetLength != -1)
					{
						packetLength = conn.Receive(receiveBuffer, 0, receiveBuffer.Length, 0);
						if (packetLength > 0)
						{
							OnDataDecrypted(DataBuffer.Wrap(receiveBuffer, 0, packetLength));
						}
					}
				}
				catch (System.Exception ex)
				{
					if (OnError != null)
					{
						OnError(new System.Exception(String.Format("DTLS server could not process incoming message.", ex.Message)));
					}
				}
			}
		}

		/// <summary>
		/// Encrypts and sends application data; before the handshake finishes, or after Close, the
		/// packet is dropped without notice.
		/// </summary>
		public void Send(DataBuffer packet)
		{
			DtlsTransport conn = Connection;
			if (conn != null)
			{
				try
				{
					conn.Send(packet.Data, packet.Index, packet.Length);
				}
				catch (System.Exception ex)
				{
					if (OnError != null)
					{
						OnError(new System.Exception(String.Format("DTLS server could not process outgoing message.", ex.Message)));
					}
				}
			}
		}

		/// <summary>
		/// Tears down connection, protocol and transport in that order, ignoring each one's failure
		/// and clearing each reference regardless; a repeated call only sets Closed again. Closed
		/// is set last.
		/// </summary>
		public void Close()
		{
			if (Connection != null)
			{
				try
				{
					Connection.Close();
				}
				catch (System.Exception)
				{
					// Do nothing.
				}
				finally
				{
					Connection = null;
				}
			}
			if (Protocol != null)
			{
				try
				{
					Protocol.Cancel();
				}
				catch (System.Exception)
				{
					// Do nothing.
				}
				finally
				{
					Protocol = null;
				}
			}
			if (Transport != null)
			{
				try
				{
					Transport.Close();
				}
				catch (System.Exception)
				{
					// Do nothing.
				}
				finally
				{
					Transport = null;
				}
			}
			Closed = true;
		}

        /// <summary>
        /// Exports 60 bytes with the DTLS-SRTP exporter label and no context, enough for two
        /// 16-byte master keys and two 14-byte salts for the AES-128 SRTP profiles: 2×16 + 2×14 =
        /// 60. Needs a completed handshake, since the export derives from its master secret.
        /// </summary>
        public byte[] GetKeyingMaterial()
        {
            return mContext.ExportKeyingMaterial("EXTRACTOR-dtls_srtp", null, 60);
        }

		/// <summary>
		/// Handles alerts this side sends. A warning close_notify is only logged at debug level,
		/// and other warnings are logged as warnings. A fatal alert is passed to OnError and not
		/// logged. Any other level is logged at debug. Nothing happens once Closed.
		/// </summary>
		public override void NotifyAlertRaised(byte alertLevel, byte alertDescription, string message, System.Exception cause)
		{
			if (!Closed)
			{
				bool notify = false;
				string innerMessage = (cause == null) ? String.Empty : String.Format(", Inner exception: {0}", cause.Message);
				string m = String.Format("DTLS server raised alert. (Level: {0}, Description: {1}, Message: '{2}'{3})", alertLevel.ToString(), alertDescription.ToString(), message, innerMessage);
				if (alertLevel == AlertLevel.warning)
				{
					if (alertDescription == AlertDescription.close_notify)
					{
						m = "Local DTLS server closed connection.";
						if (cause == null)
						{
							_log.Debug(m);
						}
						else
						{
							_log.Debug(m, cause);
						}
						notify = false;
					}
					else
					{
						if (cause == null)
						{
							_log.Warn(m);
						}
						else
						{
							_log.Warn(m, cause);
						}
					}
				}
				else if (alertLevel == AlertLevel.fatal)
				{
					notify = true;
				}
				else
				{
					if (cause == null)
					{
						_log.Debug(m);
					}
					else
					{
						_log.Debug(m, cause);
					}
				}

				if (notify)
				{
					if (OnError != null)
					{
						OnError(new System.Exception(m));
					}
				}
			}
		}

		/// <summary>
		/// Same policy for alerts received from the client, without cause text.
		/// </summary>
		public override void NotifyAlertReceived(byte alertLevel, byte alertDescription)
		{
			if (!Closed)
			{
				bool notify = false;
				string m = String.Format("DTLS server received alert. (Level: {0}, Description: {1})", alertLevel.ToString(), alertDescription.ToString());
				if (alertLevel == AlertLevel.warning)
				{
					if (alertDescription == AlertDescription.close_notify)
					{
						m = "Remote DTLS client closed connection.";
						_log.Debug(m);
						notify = false;
					}
					else
					{
						_log.Warn(m);
					}
				}
				else if (alertLevel == AlertLevel.fatal)
				{
					notify = true;
				}
				else
				{
					_log.Debug(m);
				}

				if (notify)
				{
					if (OnError != null)
					{
						OnError(new System.Exception(m));
					}
				}
			}
		}

		/// <summary>
		/// Offers the preferred suites in the given order; a suite the converter does not know
		/// becomes -1 in the list.
		/// </summary>
		protected override int[] GetCipherSuites()
		{
			int count = PreferredCipherSuites.Length;
			int[] cipherSuites = new int[count];
			for (int n = 0; n < count; n++)
			{
				cipherSuites[n] = Utility.ConvertCipherSuite(PreferredCipherSuites[n]);
			}
			return cipherSuites;
		}

		/// <summary>
		/// Requests a client certificate for RSA or ECDSA signing; the signature algorithm list is
		/// attached only when the negotiated version permits it, otherwise it is null.
		/// </summary>
		public override CertificateRequest GetCertificateRequest()
		{
			byte[] certificateTypes = new byte[] {
				ClientCertificateType.rsa_sign,
				ClientCertificateType.ecdsa_sign };
			IList serverSigAlgs = null;
			if (TlsUtilities.IsSignatureAlgorithmsExtensionAllowed(mServerVersion))
			{
				serverSigAlgs = TlsUtilities.GetDefaultSupportedSignatureAlgorithms();
			}
			return new CertificateRequest(certificateTypes, serverSigAlgs, null);
		}

		/// <summary>
		/// Accepts the client only if the hash of the first certificate in its chain matches the
		/// expected fingerprint. A missing or empty chain gives bad_certificate, and an unknown
		/// hash name or a mismatch gives access_denied; either alert aborts the handshake.
		/// </summary>
		public override void NotifyClientCertificate(Certificate clientCertificate)
		{
			if (clientCertificate == null)
			{
				throw new TlsFatalAlert(AlertDescription.bad_certificate);
			}
			X509CertificateStructure[] chain = clientCertificate.GetCertificateList();
			if (chain == null || chain.Length == 0)
			{
				throw new TlsFatalAlert(AlertDescription.bad_certificate);
			}
			X509CertificateStructure x509CertificateStructure = chain[0];
			string remoteFpHex = null;

			// Names are matched case-insensitively, e.g. "SHA-256" lowercases to sha-256 and
			// selects SHA-256.
			switch (RemoteFingerprintAlgorithm.ToLower())
			{
				case "sha2":
				case "sha256":
				case "sha-256":
					remoteFpHex = HashContextBase.Compute(HashType.Sha256, DataBuffer.Wrap(x509CertificateStructure.GetEncoded())).ToHexString();
					break;
				case "sha":
				case "sha1":
				case "sha-1":
					remoteFpHex = HashContextBase.Compute(HashType.Sha1, DataBuffer.Wrap(x509CertificateStructure.GetEncoded())).ToHexString();
					break;
				default:
					throw new TlsFatalAlert(AlertDescription.access_denied);
			}
			// Both sides are compared in lowercase with colons removed from the expected value,
			// e.g. "AB:CD:EF" becomes "abcdef".
			if (remoteFpHex.ToLower() != RemoteFingerprint.Replace(":", "").ToLower())
			{
                throw new TlsFatalAlert(AlertDescription.access_denied);
			}

            // Reached only after a match; the DER bytes are encoded again and handed to
            // OnRemoteCertificate, and an encoding failure is only logged.
            byte[] certificateContents = null;
			try
			{
				certificateContents = x509CertificateStructure.GetEncoded();
			}
			catch (System.Exception ex)
			{
				Log.Error("Could not process remote DTLS certificate.", ex);
			}
			if (certificateContents != null)
			{
                if (OnRemoteCertificate != null)
				{
                    OnRemoteCertificate(certificateContents);
				}
			}
		}

        /// <summary>
        /// The base completion runs first, then keying material is exported only when a listener is
        /// attached.
        /// </summary>
        public override void NotifyHandshakeComplete()
        {
            base.NotifyHandshakeComplete();
            
            Action1<DataBuffer> onKeyingMaterialAvailable = OnKeyingMaterialAvailable;
            if (onKeyingMaterialAvailable != null)
            {
                DataBuffer keyingMaterial = DataBuffer.Wrap(GetKeyingMaterial());
                onKeyingMaterialAvailable(keyingMaterial);
            }
        }

        /// <summary>
        /// Returns null when the certificate's key is not ECDSA or when the client's signature list
        /// has no ECDSA entry. When the client sent no list, credentials are built without an
        /// explicit algorithm pair.
        /// </summary>
        protected override Org.BouncyCastle.Crypto.Tls.TlsSignerCredentials GetECDsaSignerCredentials()
        {
            AsymmetricKeyParameter ecdsaPrivateKey = Utility.GetEcdsaPrivateKey(Certificate);
            if (ecdsaPrivateKey == null)
            {
                return null;
            }

            if (mSupportedSignatureAlgorithms == null)
            {
                return new DefaultTlsSignerCredentials(mContext, Utility.GetCertificate(Certificate), ecdsaPrivateKey);
            }

            SignatureAndHashAlgorithm selectedSigAndHashAlg = Utility.GetSignatureAndHashAlgorithm(mSupportedSignatureAlgorithms, SignatureAlgorithm.ecdsa);
            if (selectedSigAndHashAlg == null)
            {
                return null;
            }

            return new DefaultTlsSignerCredentials(mContext, Utility.GetCertificate(Certificate), ecdsaPrivateKey, selectedSigAndHashAlg);
        }

        /// <summary>
        /// Same selection as for ECDSA, using the RSA key and the first RSA entry in the client's
        /// list.
        /// </summary>
        protected override Org.BouncyCastle.Crypto.Tls.TlsSignerCredentials GetRsaSignerCredentials()
        {
            AsymmetricKeyParameter rsaPrivateKey = Utility.GetRsaPrivateKey(Certificate);
            if (rsaPrivateKey == null)
            {
                return null;
            }

            if (mSupportedSignatureAlgorithms == null)
            {
                return new DefaultTlsSignerCredentials(mContext, Utility.GetCertificate(Certificate), rsaPrivateKey);
            }

            SignatureAndHashAlgorithm selectedSigAndHashAlg = Utility.GetSignatureAndHashAlgorithm(mSupportedSignatureAlgorithms, SignatureAlgorithm.rsa);
            if (selectedSigAndHashAlg == null)
            {
                return null;
            }

            return new DefaultTlsSignerCredentials(mContext, Utility.GetCertificate(Certificate), rsaPrivateKey, selectedSigAndHashAlg);
        }

        /// <summary>
        /// Used by RSA key-transport suites; returns null when the certificate's key is not RSA.
        /// </summary>
        protected override TlsEncryptionCredentials GetRsaEncryptionCredentials()
        {
            AsymmetricKeyParameter rsaPrivateKey = Utility.GetRsaPrivateKey(Certificate);
            if (rsaPrivateKey == null)
            {
                return null;
            }

            return new DefaultTlsEncryptionCredentials(mContext, Utility.GetCertificate(Certificate), rsaPrivateKey);
        }
	}
}
