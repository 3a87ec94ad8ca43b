/*
 * Runs the client side of a DTLS handshake with the Bouncy Castle DTLS client protocol, over an
 * in-memory UdpTransport instead of a socket. The caller feeds incoming datagrams to Receive, and
 * the transport hands outgoing records to TransportCallback, which forwards them through
 * SendCallback. Open calls Protocol.Connect, which runs the handshake against that transport and
 * returns the DtlsTransport stored in Connection. While Connection is still null, outgoing
 * handshake records are grouped into flights; once it is set, they pass straight through. Receive
 * and Open share ConnectionLock while reading decrypted data, and a finished handshake saves the
 * session for resumption and publishes SRTP keying material.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Org.BouncyCastle.Crypto.Prng;
using Org.BouncyCastle.Crypto.Signers;
using Org.BouncyCastle.Crypto.Tls;

namespace VALMEBEX.IceLink.Dtls.BouncyCastle
{
	internal class Client : DefaultTlsClient, IClient
	{
		//
		// Public members.
		//

		public int[] SupportedSrtpProtectionProfiles { get; private set; }
		/// <summary>
		/// Set from the first profile in the server's use_srtp extension; it stays 0 if the server
		/// sends none.
		/// </summary>
		public int SelectedSrtpProtectionProfile { get; private set; }
		/// <summary>
		/// Set only at the end of Close; after that, alerts are ignored and TransportCallback drops
		/// outgoing packets.
		/// </summary>
		public bool Closed { get; private set; }
		public string RemoteFingerprintAlgorithm { get; private set; }
		public string RemoteFingerprint { get; private set; }
		public DtlsCertificate Certificate { get; private set; }
		public DtlsCipherSuite[] PreferredCipherSuites { get; private set; }
		public DtlsProtocolVersion Version { get; private set; }
		/// <summary>
		/// Each call wraps the shared receive buffer, so the data is only valid until
		/// ProcessReceived reads the next record.
		/// </summary>
		public Action1<DataBuffer> OnDataDecrypted { get; set; }
		public Action1<DataBuffer> OnKeyingMaterialAvailable { get; set; }
		public Action1<Exception> OnError { get; set; }
		public Action1<byte[]> OnRemoteCertificate { get; private set; }

		/// <summary>
		/// Only stores settings and builds the transport; nothing goes on the wire until Open.
		/// remoteFingerprint is dereferenced, so it must not be null.
		/// </summary>
		public Client(DtlsCertificate certificate, DtlsCipherSuite[] cipherSuites, DtlsProtocolVersion version, DtlsFingerprint remoteFingerprint, int[] protectionProfiles, Action1<byte[]> onRemoteCertificate, Action1<DataBuffer> sendCallback)
		{
			// With no stored session, the first handshake offers nothing to resume.
			mSession = null;
			Certificate = certificate;
			PreferredCipherSuites = cipherSuites;
			Version = version;
			RemoteFingerprintAlgorithm = remoteFingerprint.Algorithm;
			RemoteFingerprint = remoteFingerprint.Value;
			SupportedSrtpProtectionProfiles = protectionProfiles;
			OnRemoteCertificate = onRemoteCertificate;
			ConnectionLock = new object();
			SendCallback = sendCallback;
			Transport = new UdpTransport(TransportCallback);
		}

		/// <summary>
		/// Returns null on success, or an Error with DtlsKeyExchangeFailed if the handshake throws
		/// or the client was closed meanwhile.
		/// </summary>
		public Error Open()
		{
			try
			{
				Protocol = new ClientProtocol();
				// Connection is still null until this returns, which is what makes
				// TransportCallback buffer handshake flights instead of sending each record.
				Connection = Protocol.Connect(this, Transport);

				lock (ConnectionLock)
				{
					// Sized to the connection's receive limit so one whole decrypted record fits.
					receiveBuffer = new byte[Connection.GetReceiveLimit()];
					// Drains any application data that arrived right after the handshake, under
					// the same lock Receive uses.
					ProcessReceived();
				}

				// Closed is set only by Close, so a Close during the handshake turns a finished
				// Connect into a failure.
				if (Closed)
				{
					return new Error(ErrorCode.DtlsKeyExchangeFailed, new Exception("Could not connect to DTLS server."));
				}

				return null;
			}
			catch (Exception ex)
			{
				return new Error(ErrorCode.DtlsKeyExchangeFailed, ex);
			}
		}

		/// <summary>
		/// Encrypts and sends application data; this does nothing before the handshake finishes or
		/// after Close. Failures go to OnError rather than to the caller.
		/// </summary>
		public void Send(DataBuffer packet)
		{
			var connection = Connection;
			if (connection != null)
			{
				try
				{
					connection.Send(packet.Data, packet.Index, packet.Length);
				}
				catch (Exception ex)
				{
					var onError = OnError;
					if (onError != null)
					{
						onError(new Exception(string.Format("DTLS client could not process outgoing message. {0}", ex.Message)));
					}
				}
			}
		}

		/// <summary>
		/// Pushes the raw datagram into the transport, where the handshake inside Connect reads it.
		/// After the handshake, ProcessReceived decrypts it at once. Exceptions here are discarded.
		/// </summary>
		public void Receive(DataBuffer packet)
		{
			if (Connection == null && _log.IsDebugEnabled)
			{
				_log.Debug(string.Format("Received DTLS packet ({0} bytes).", packet.Length.ToString()));
			}

			try
			{
				lock (ConnectionLock)
				{
					var transport = Transport;
					if (transport != null)
					{
						transport.Push(packet);
					}
					ProcessReceived();
				}
			}
			catch (Exception)
			{

			}
		}

		/// <summary>
		/// Tears down the connection, then the protocol, then the transport. Each field is nulled
		/// in finally, so a throwing close still leaves it cleared and the next steps still run.
		/// </summary>
		public void Close()
		{
			var connection = Connection;
			if (connection != null)
			{
				try
				{
					connection.Close();
				}
				catch (Exception)
				{

				}
				finally
				{
					Connection = null;
				}
			}

			var protocol = Protocol;
			if (protocol != null)
			{
				try
				{
					protocol.Cancel();
				}
				catch (Exception)
				{

				}
				finally
				{
					Protocol = null;
				}
			}

			var transport = Transport;
			if (transport != null)
			{
				try
				{
					transport.Close();
				}
				catch (Exception)
				{

				}
				finally
				{
					Transport = null;
				}
			}

			Closed = true;
		}

		/// <summary>
		/// Exports 60 bytes with the DTLS-SRTP exporter label and no context. For a profile with
		/// 128-bit keys and 112-bit salts, that is two 16-byte keys plus two 14-byte salts. It
		/// needs the context set up by the handshake.
		/// </summary>
		public byte[] GetKeyingMaterial()
		{
			return mContext.ExportKeyingMaterial(ExporterLabel.dtls_srtp, null, 60);
		}

		//
		// Private members.
		//

		private TlsSession mSession;
		private byte[] receiveBuffer;
		private UdpTransport Transport;
		private ClientProtocol Protocol;
		private DtlsTransport Connection;
		private object ConnectionLock;
		private Action1<DataBuffer> SendCallback;
		/// <summary>
		/// Holds parsed handshake records written by the protocol until a flight boundary is seen.
		/// </summary>
		private List<Message> HandshakeFlight = new List<Message>();

		private static ILog _log = Log.GetLogger(typeof(Client));

		/// <summary>
		/// Called by the transport for each outgoing datagram. After the handshake, the bytes go
		/// straight to SendCallback; during it, records are buffered and sent together at flight
		/// boundaries.
		/// </summary>
		private void TransportCallback(byte[] packet)
		{
			if (!Closed)
			{
				if (Connection == null)
				{
					if (_log.IsDebugEnabled)
					{
						_log.Debug(string.Format("Sending DTLS packet ({0} bytes).", packet.Length.ToString()));
					}

					var packets = Message.ParseMultiple(DataBuffer.Wrap(packet));
					if (packets != null)
					{
						foreach (var bytes in packets)
						{
							HandshakeFlight.Add(bytes);
						}
					}

					if (HandshakeFlight.Count >= 1)
					{
						var last = HandshakeFlight[HandshakeFlight.Count - 1];
						// A ClientHello at the end marks the first flight, or a resend after
						// HelloVerifyRequest, so it is sent at once.
						if (last.ContentType == ContentType.Handshake && last.HandshakeType == HandshakeType.ClientHello)
						{
							SendHandshakeFlight();
							return;
						}

						// ChangeCipherSpec followed by a handshake record (Finished) ends the
						// second flight. So Certificate, ClientKeyExchange and CertificateVerify
						// wait, then all go out in one packet with it.
						if (HandshakeFlight.Count >= 2 &&
							HandshakeFlight[HandshakeFlight.Count - 2].ContentType == ContentType.ChangeCipherSpec &&
							last.ContentType == ContentType.Handshake)
						{
							SendHandshakeFlight();
							return;
						}
					}
				}
				else
				{
					SendCallback(DataBuffer.Wrap(packet));
				}
			}
		}

		/// <summary>
		/// Joins the raw bytes of every buffered record, starting from the first, and sends them as
		/// one packet. It is only called when at least one record is buffered, and it clears the
		/// buffer before sending.
		/// </summary>
		private void SendHandshakeFlight()
		{
			var fullpacket = HandshakeFlight[0].Raw;
			for (int ii = 1; ii < HandshakeFlight.Count; ii++)
			{
				fullpacket.Append(HandshakeFlight[ii].Raw);
			}
			HandshakeFlight.Clear();
			SendCallback(fullpacket);
		}

		/// <summary>
		/// Polls with a zero wait until Receive returns -1, meaning nothing is left. A 0-byte read
		/// keeps looping, while each record with data goes to OnDataDecrypted. Does nothing until
		/// Open has set both Connection and the buffer.
		/// </summary>
		private void ProcessReceived()
		{
			var connection = Connection;
			var buffer = receiveBuffer;
			if (connection != null && buffer != null)
			{
				try
				{
					int received = 0;
					while (received != -1)
					{
						received = connection.Receive(buffer, 0, buffer.Length, 0);
						if (received > 0)
						{
							OnDataDecrypted(DataBuffer.Wrap(buffer, 0, received));
						}
					}
				}
				catch (Exception ex)
				{
					var onError = OnError;
					if (onError != null)
					{
						onError(new Exception(string.Format("DTLS client could not process incoming message. {0}", ex.Message)));
					}
				}
			}
		}

		/// <summary>
		/// Returns the session saved by NotifyHandshakeComplete, or null before the first completed
		/// handshake.
		/// </summary>
		public override TlsSession GetSessionToResume()
		{
			return mSession;
		}

		/// <summary>
		/// Handles alerts this client sends. A warning close_notify is logged at debug, other
		/// warnings at warn, and any other non-fatal level at debug. Fatal alerts are not logged
		/// here but go to OnError.
		/// </summary>
		public override void NotifyAlertRaised(byte alertLevel, byte alertDescription, string message, Exception cause)
		{
			if (!Closed)
			{
				bool dtlsErr = false;

				var causeText = cause == null ? string.Empty : string.Format(", Inner exception: {0}", cause.Message);
				var detailText = string.Format("DTLS client raised alert. (Level: {0}, Description: {1}, Message: '{2}'{3})", alertLevel.ToString(), alertDescription.ToString(), message, causeText);

				if (alertLevel == AlertLevel.warning)
				{
					if (alertDescription == AlertDescription.close_notify)
					{
						//"closing" alert means an intentionally closed connection, not err per se.

						detailText = "Local DTLS client closed connection.";
						if (cause == null)
						{
							_log.Debug(detailText);
						}
						else
						{
							_log.Debug(detailText, cause);
						}
						dtlsErr = false;
					}
					else
					{
						if (cause == null)
						{
							_log.Warn(detailText);
						}
						else
						{
							_log.Warn(detailText, cause);
						}
					}
				}
				else if (alertLevel == AlertLevel.fatal)
				{
					dtlsErr = true;
				}
				else
				{
					if (cause == null)
					{
						_log.Debug(detailText);
					}
					else
					{
						_log.Debug(detailText, cause);
					}
				}

				if (dtlsErr)
				{
					var onError = OnError;
					if (onError != null)
					{
						onError(new Exception(detailText));
					}
				}
			}
		}

		/// <summary>
		/// Same level rules as NotifyAlertRaised, applied to alerts received from the server.
		/// </summary>
		public override void NotifyAlertReceived(byte alertLevel, byte alertDescription)
		{
			if (!Closed)
			{
				bool dtlsErr = false;

				var detailText = string.Format("DTLS client received alert. (Level: {0}, Description: {1})", alertLevel.ToString(), alertDescription.ToString());

				if (alertLevel == AlertLevel.warning)
				{
					if (alertDescription == AlertDescription.close_notify)
					{
						//"closing" alert means an intentionally closed connection, not err per se.

						detailText = "Remote DTLS server closed connection.";
						_log.Debug(detailText);
						dtlsErr = false;
					}
					else
					{
						_log.Warn(detailText);
					}
				}
				else if (alertLevel == AlertLevel.fatal)
				{
					dtlsErr = true;
				}
				else
				{
					_log.Debug(detailText);
				}

				if (dtlsErr)
				{
					var onError = OnError;
					if (onError != null)
					{
						onError(new Exception(detailText));
					}
				}
			}
		}

		/// <summary>
		/// Adds use_srtp with the supported profiles and an empty MKI. If any offered suite is ECC
		/// and the certificate key is ECDSA, it advertises only that key's curve and uncompressed
		/// points.
		/// </summary>
		public override IDictionary GetClientExtensions()
		{
			// Convert prefs to useSrtp bitmasks
			IDictionary clientExtensions = TlsExtensionsUtilities.EnsureExtensionsInitialised(base.GetClientExtensions());

			if (SupportedSrtpProtectionProfiles != null)
			{
				TlsSRTPUtils.AddUseSrtpExtension(
					clientExtensions,
					new UseSrtpData(SupportedSrtpProtectionProfiles, new byte[] { }));
			}

			if (TlsEccUtilities.ContainsEccCipherSuites(GetCipherSuites()))
			{
				var certificateKey = Certificate.Key;
				if (certificateKey.Type == AsymmetricKeyType.Ecdsa)
				{
					var ecdsaKey = (EcdsaKey)certificateKey;
					if (ecdsaKey.NamedCurve == EcdsaNamedCurve.P256)
					{
						/* We only support secp256r1 for now. */
						mNamedCurves = new int[] { NamedCurve.secp256r1 };
					}
					else if (ecdsaKey.NamedCurve == EcdsaNamedCurve.P384)
					{
						/* We only support secp384r1 for now. */
						mNamedCurves = new int[] { NamedCurve.secp384r1 };
					}
					else if (ecdsaKey.NamedCurve == EcdsaNamedCurve.P521)
					{
						/* We only support secp521r1 for now. */
						mNamedCurves = new int[] { NamedCurve.secp521r1 };
					}

					/* We only support uncompressed for now. */
					mClientECPointFormats = new byte[] { ECPointFormat.uncompressed };

					/* Set the extensions. */
					TlsEccUtilities.AddSupportedEllipticCurvesExtension(clientExtensions, mNamedCurves);
					TlsEccUtilities.AddSupportedPointFormatsExtension(clientExtensions, mClientECPointFormats);
				}
			}

			return clientExtensions;
		}

		/// <summary>
		/// The server may only choose from the offered list, so a profile outside it aborts the
		/// handshake with illegal_parameter.
		/// </summary>
		public override void ProcessServerExtensions(IDictionary serverExtensions)
		{
			base.ProcessServerExtensions(serverExtensions);

			if (serverExtensions != null && SupportedSrtpProtectionProfiles != null)
			{
				/*
				* RFC 5764 4.1.1 servers MUST NOT select a value that is not one of the values in
				* the UseSRTPData.protection_profiles list.
				*/
				var useSrtpData = TlsSRTPUtils.GetUseSrtpExtension(serverExtensions);
				if (useSrtpData != null && useSrtpData.ProtectionProfiles != null && useSrtpData.ProtectionProfiles.Length != 0)
				{
					// We don't support bitmasks yet, so simply grab the first one.
					SelectedSrtpProtectionProfile = useSrtpData.ProtectionProfiles[0];
					if (!ValidateSelectedSrtpProtectionProfile())
					{
						throw new TlsFatalAlert(AlertDescription.illegal_parameter);
					}
				}
			}
		}

		/// <summary>
		/// Linear search of the offered profiles; it is reached only when
		/// SupportedSrtpProtectionProfiles is non-null.
		/// </summary>
		private bool ValidateSelectedSrtpProtectionProfile()
		{
			foreach (int protectionProfile in SupportedSrtpProtectionProfiles)
			{
				if (SelectedSrtpProtectionProfile == protectionProfile)
				{
					return true;
				}
			}
			return false;
		}

		/// <summary>
		/// ClientVersion and MinimumVersion both follow Version, so Dtls12 accepts only DTLS 1.2,
		/// and any other setting offers only DTLS 1.0.
		/// </summary>
		public override ProtocolVersion ClientVersion
		{
			get
			{
				if (Version == DtlsProtocolVersion.Dtls12)
				{
					return ProtocolVersion.DTLSv12;
				}
				else
				{
					return ProtocolVersion.DTLSv10;
				}
			}
		}

		public override ProtocolVersion MinimumVersion
		{
			get
			{
				if (Version == DtlsProtocolVersion.Dtls12)
				{
					return ProtocolVersion.DTLSv12;
				}
				else
				{
					return ProtocolVersion.DTLSv10;
				}
			}
		}

		/// <summary>
		/// Converts the preferred suites in order, so their order is the preference order offered
		/// in ClientHello.
		/// </summary>
		public override int[] GetCipherSuites()
		{
			var len = PreferredCipherSuites.Length;
			var result = new int[len];
			for (int ii = 0; ii < len; ii++)
			{
				result[ii] = Utility.ConvertCipherSuite(PreferredCipherSuites[ii]);
			}
			return result;
		}

		public override TlsAuthentication GetAuthentication()
		{
			return new ClientAuthentication(mContext, Certificate, RemoteFingerprintAlgorithm, RemoteFingerprint, OnRemoteCertificate);
		}

		/// <summary>
		/// Keeps the resumable session, if any, for GetSessionToResume, then exports keying
		/// material only when a listener is set.
		/// </summary>
		public override void NotifyHandshakeComplete()
		{
			base.NotifyHandshakeComplete();

			var session = mContext.ResumableSession;
			if (session != null)
			{
				mSession = session;
			}

			var onKeyingMaterialAvailable = OnKeyingMaterialAvailable;
			if (onKeyingMaterialAvailable != null)
			{
				var keyingMaterial = DataBuffer.Wrap(GetKeyingMaterial());
				onKeyingMaterialAvailable(keyingMaterial);
			}
		}
	}
}
