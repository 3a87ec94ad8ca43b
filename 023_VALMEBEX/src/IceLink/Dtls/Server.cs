/*
 * Runs the server side of a DTLS handshake over a caller-supplied send callback, then encrypts and
 * decrypts application data on the resulting connection. Open builds a ServerProtocol and a
 * UdpTransport and blocks in Accept while Receive pushes incoming packets into the transport.
 * Outgoing handshake packets are buffered into flights and handed to the send callback; after the
 * handshake, each packet is sent as it comes. Decrypted data is drained under ConnectionLock and
 * delivered through OnDataDecrypted. As the TLS server peer, the class picks cipher suites,
 * version bounds and an SRTP protection profile, requests an RSA client certificate, and checks
 * that certificate against an expected fingerprint.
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
    /// Implements a DTLS server.
    /// </summary>
    internal class Server : DefaultTlsServer
    {
        /// <summary>
        /// Sized to the connection's receive limit once the handshake completes. It is null until
        /// then, which makes ProcessReceived do nothing.
        /// </summary>
        private byte[] receiveBuffer;

        /// <summary>
        /// Gets or sets the supported SRTP protection profiles.
        /// </summary>
        /// <value>The supported SRTP protection profiles.</value>
        public int[] SupportedSrtpProtectionProfiles { get; private set; }

        /// <summary>
        /// Gets or sets the client SRTP protection profiles.
        /// </summary>
        /// <value>The client SRTP protection profiles.</value>
        public int[] ClientSrtpProtectionProfiles { get; private set; }

        /// <summary>
        /// Gets or sets the selected SRTP protection profile.
        /// </summary>
        /// <value>The selected SRTP protection profile.</value>
        public int SelectedSrtpProtectionProfile { get; private set; }

        /// <summary>
        /// Gets the closed flag.
        /// </summary>
        /// <value>The closed flag.</value>
        public bool Closed { get; private set; }

        /// <summary>
        /// Gets the remote fingerprint algorithm.
        /// </summary>
        /// <value>The remote fingerprint algorithm.</value>
        public string RemoteFingerprintAlgorithm { get; private set; }

        /// <summary>
        /// Gets the certificate.
        /// </summary>
        /// <value>The certificate.</value>
        public DtlsCertificate Certificate { get; private set; }

        /// <summary>
        /// Gets the preferred cipher suites.
        /// </summary>
        /// <value>The preferred cipher suites.</value>
        public DtlsCipherSuite[] PreferredCipherSuites { get; private set; }

        /// <summary>
        /// Gets the min version.
        /// </summary>
        /// <value>The min version.</value>
        public DtlsProtocolVersion MinVersion { get; private set; }

        /// <summary>
        /// Gets the max version.
        /// </summary>
        /// <value>The max version.</value>
        public DtlsProtocolVersion MaxVersion { get; private set; }

        /// <summary>
        /// Gets the remote fingerprint.
        /// </summary>
        /// <value>The remote fingerprint.</value>
        public string RemoteFingerprint { get; private set; }

        /// <summary>
        /// Gets or sets the on data decrypted action.
        /// </summary>
        /// <value>The on data decrypted action.</value>
        public Action1<DataBuffer> OnDataDecrypted { get; set; }

        /// <summary>
        /// Gets or sets the on error action.
        /// </summary>
        /// <value>The on error action.</value>
        public Action1<Exception> OnError { get; set; }

        /// <summary>
        /// Gets the on remote certificate action.
        /// </summary>
        /// <value>The on remote certificate action.</value>
        public Action1<DtlsCertificate> OnRemoteCertificate { get; private set; }

        /// <summary>
        /// Handshake messages produced before the connection exists are collected here until a
        /// flight is complete; SendHandshakeFlight then sends them together and clears the list.
        /// </summary>
        List<Message> HandshakeFlight = new List<Message>();

        private UdpTransport Transport;
        private ServerProtocol Protocol;
        private DtlsTransport Connection;
        /// <summary>
        /// Serializes Transport.Push and ProcessReceived between Open and Receive, so only one
        /// thread at a time drains decrypted data into receiveBuffer.
        /// </summary>
        private object ConnectionLock;
        /// <summary>
        /// Set by Open; used both for buffered handshake flights and for every packet sent after
        /// the handshake.
        /// </summary>
        private Action1<DataBuffer> SendCallback;

        /// <summary>
        /// Creates a new instance.
        /// </summary>
        /// <param name="certificate">The certificate.</param>
        /// <param name="cipherSuites"></param>
        /// <param name="remoteFingerprint"></param>
        public Server(DtlsCertificate certificate, DtlsCipherSuite[] cipherSuites, DtlsProtocolVersion minVersion, DtlsProtocolVersion maxVersion, DtlsFingerprint remoteFingerprint, int[] protectionProfiles, Action1<DtlsCertificate> onRemoteCertificate)
        {
            Certificate = certificate;
            PreferredCipherSuites = cipherSuites;
            MinVersion = minVersion;
            MaxVersion = maxVersion;
            // remoteFingerprint is dereferenced here, so it must not be null. Its algorithm and
            // value are checked later in NotifyClientCertificate.
            RemoteFingerprintAlgorithm = remoteFingerprint.Algorithm;
            RemoteFingerprint = remoteFingerprint.Value;

            SupportedSrtpProtectionProfiles = protectionProfiles;
            // -1 marks that no SRTP profile is selected; GetServerExtensions adds use_srtp only
            // once a value of 0 or above has been chosen.
            SelectedSrtpProtectionProfile = -1;
            OnRemoteCertificate = onRemoteCertificate;
            ConnectionLock = new object();
        }

        /// <summary>
        /// Waits for an incoming connection to the DTLS server and handles the handshake.
        /// </summary>
        public Error Open(Action1<DataBuffer> sendCallback)
        {
            try
            {
                // SendCallback is assigned before Accept starts, because the handshake emits
                // packets through TransportCallback as soon as it runs.
                SendCallback = sendCallback;

                Protocol = new ServerProtocol();
                Transport = new UdpTransport(TransportCallback);

                // Accept runs the whole server handshake over Transport and returns only when it
                // finishes or fails. Meanwhile Connection is still null, so TransportCallback
                // buffers flights and Receive logs each incoming packet.
                Connection = Protocol.Accept(this, Transport);

                lock (ConnectionLock)
                {
                    // Once connected, the buffer is sized to the connection's receive limit. Any
                    // application data already available is drained right away, under the same
                    // lock Receive uses.
                    receiveBuffer = new byte[Connection.GetReceiveLimit()];
                    ProcessReceived();
                }

                // Closed may already be set if Close ran while the handshake was in progress; that
                // case is reported as a key-exchange failure rather than success.
                if (Closed)
                {
                    return new Error(ErrorCode.DtlsKeyExchangeFailed)
                    {
                        Exception = new Exception("Could not accept DTLS client connection.")
                    };
                }
                else
                {
                    // null means the handshake completed and the connection is usable.
                    return null;
                }
            }
            catch (Exception ex)
            {
                // Any failure in Accept, including fatal alerts thrown by the callbacks in this
                // class, is returned as DtlsKeyExchangeFailed with the exception attached instead
                // of being thrown.
                return new Error(ErrorCode.DtlsKeyExchangeFailed)
                {
                    Exception = ex
                };
            }
        }

        /// <summary>
        /// Receives every packet the protocol wants to send; after Close nothing is forwarded.
        /// </summary>
        private void TransportCallback(byte[] packet)
        {
            if (!Closed)
            {
                if (Connection == null)
                {
                    Log.Debug(string.Format("Sending DTLS packet ({0} bytes).", packet.Length.ToString()));

                    // During the handshake each packet is split into its messages, so a flight can
                    // be judged by its last message. A packet that parses to null adds nothing.
                    var messages = Message.ParseMultiple(DataBuffer.Wrap(packet));
                    if (messages != null)
                    {
                        foreach (var message in messages)
                        {
                            HandshakeFlight.Add(message);
                        }
                    }

                    if (HandshakeFlight.Count >= 1)
                    {
                        var last = HandshakeFlight[HandshakeFlight.Count - 1];

                        // A flight ends after ServerHelloDone, HelloRequest or HelloVerifyRequest,
                        // so all buffered messages go out in one send at that point.
                        if (last.ContentType == ContentType.Handshake && (last.HandshakeType == HandshakeType.ServerHelloDone || last.HandshakeType == HandshakeType.HelloRequest || last.HandshakeType == HandshakeType.HelloVerifyRequest))
                        {
                            SendHandshakeFlight();
                        }
                        else if (HandshakeFlight.Count >= 2 && HandshakeFlight[HandshakeFlight.Count - 2].ContentType == ContentType.ChangeCipherSpec && last.ContentType == ContentType.Handshake)
                        {
                            // The other flight end is a ChangeCipherSpec immediately followed by a
                            // handshake record, which in TLS is the Finished message.
                            SendHandshakeFlight();
                        }
                    }
                }
                else
                {
                    // After the handshake, each encrypted packet is passed straight to the send
                    // callback with no buffering.
                    SendCallback(DataBuffer.Wrap(packet));
                }
            }
        }

        private void SendHandshakeFlight()
        {
            // Joins the raw bytes of all buffered messages in order, starting from the first
            // message's buffer. It clears the list so the next flight starts empty, then makes a
            // single send.
            var flight = HandshakeFlight[0].Raw;
            for (var j = 1; j < HandshakeFlight.Count; j++)
            {
                flight.Append(HandshakeFlight[j].Raw);
            }
            HandshakeFlight.Clear();
            SendCallback(flight);
        }

        /// <summary>
        /// Receives data from the remote entity.
        /// </summary>
        /// <param name="packet">The packet.</param>
        public void Receive(DataBuffer packet)
        {
            // Incoming packets are logged only while Connection is null, that is, before the
            // handshake completes.
            if (Connection == null)
            {
                Log.Debug(string.Format("Received DTLS packet ({0} bytes).", packet.Length.ToString()));
            }

            // Any exception from pushing or processing is discarded, so Receive never throws to
            // its caller; decryption errors are reported through OnError inside ProcessReceived.
            try
            {
                lock (ConnectionLock)
                {
                    // After Close, Transport is null and the packet is dropped. ProcessReceived
                    // then does nothing either, because Connection is also null.
                    if (Transport != null)
                    {
                        Transport.Push(packet);
                    }

                    // During the handshake Connection is null, so this call does nothing;
                    // afterwards it decrypts whatever the push made available.
                    ProcessReceived();
                }
            }
            catch (Exception)
            {
                // Ignore.
            }
        }

        private void ProcessReceived()
        {
            // Reads Connection once into a local, so a concurrent Close that nulls the field does
            // not affect this pass.
            var connection = Connection;
            if (connection != null && receiveBuffer != null)
            {
                try
                {
                    int length = 0;
                    // With a wait of 0, Receive returns -1 when no record is ready, which ends the
                    // loop. A length of 0 is skipped but keeps looping, and each positive length
                    // is delivered wrapped over receiveBuffer.
                    while (length != -1)
                    {
                        length = connection.Receive(receiveBuffer, 0, receiveBuffer.Length, 0);
                        if (length > 0)
                        {
                            OnDataDecrypted(DataBuffer.Wrap(receiveBuffer, 0, length));
                        }
                    }
                }
                catch (Exception ex)
                {
                    // An exception ends the drain loop for this call and is reported as a new
                    // exception through OnError, if one is set.
                    if (OnError != null)
                    {
                        OnError(new Exception(string.Format("DTLS server could not process incoming message.", ex.Message)));
                    }
                }
            }
        }

        /// <summary>
        /// Sends data to the remote entity.
        /// </summary>
        /// <param name="packet">The packet.</param>
        public void Send(DataBuffer packet)
        {
            // Sending does nothing before the handshake completes or after Close, since Connection
            // is null then. packet.Index and packet.Length select the slice of packet.Data to
            // encrypt.
            var connection = Connection;
            if (connection != null)
            {
                try
                {
                    connection.Send(packet.Data, packet.Index, packet.Length);
                }
                catch (Exception ex)
                {
                    if (OnError != null)
                    {
                        OnError(new Exception(string.Format("DTLS server could not process outgoing message.", ex.Message)));
                    }
                }
            }
        }

        /// <summary>
        /// Closes the DTLS server and cleans up any resources used.
        /// </summary>
        public void Close()
        {
            // Tears down the connection, then the protocol, then the transport. Each step ignores
            // exceptions and nulls its field in finally, so a repeated Close skips parts already
            // released.
            if (Connection != null)
            {
                try
                {
                    Connection.Close();
                }
                catch (Exception)
                {
                    // Ignore.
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
                catch (Exception)
                {
                    // Ignore.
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
                catch (Exception)
                {
                    // Ignore.
                }
                finally
                {
                    Transport = null;
                }
            }

            // Set last; TransportCallback, both alert notifications and Open's result all check
            // it.
            Closed = true;
        }

         /// <summary>
        /// Gets the keying material.
        /// </summary>
        /// <returns>The keying material.</returns>
        public byte[] GetKeyingMaterial()
        {
            // Exports 60 bytes under the DTLS-SRTP exporter label from the base class's TLS
            // context. This needs the handshake to have completed.
            return mContext.ExportKeyingMaterial(ExporterLabel.dtls_srtp, null, 60);
        }

        /// <summary>
        /// Inform peer on an alert that was raised.
        /// </summary>
        /// <param name="alertLevel">Alert level.</param>
        /// <param name="alertDescription">Alert description.</param>
        /// <param name="message">Alert message.</param>
        /// <param name="cause">Exception cause.</param>
        public override void NotifyAlertRaised(byte alertLevel, byte alertDescription, string message, Exception cause)
        {
            // Alerts are ignored once Closed is set, so teardown does not surface as errors.
            if (!Closed)
            {
                bool error = false;
                string addendum = cause == null ? string.Empty : string.Format(", Inner exception: {0}", cause.Message);
                string description = string.Format("DTLS server raised alert. (Level: {0}, Description: {1}, Message: '{2}'{3})", alertLevel.ToString(), alertDescription.ToString(), message, addendum);
                // In TLS, level 1 is a warning and level 2 is fatal. A warning with description 0
                // is logged at debug level and other warnings at warn level. Fatal alerts are not
                // logged here but passed to OnError, and unknown levels are logged at debug. For
                // example, level 2 with description 20 raises OnError with "DTLS server raised
                // alert. (Level: 2, Description: 20, ...)".
                if (alertLevel == 1)
                {
                    if (alertDescription == 0)
                    {
                        description = "Local DTLS server closed connection.";

                        if (cause == null)
                        {
                            Log.Debug(description);
                        }
                        else
                        {
                            Log.Debug(description, cause);
                        }

                        error = false;
                    }
                    else
                    {
                        if (cause == null)
                        {
                            Log.Warn(description);
                        }
                        else
                        {
                            Log.Warn(description, cause);
                        }
                    }
                }
                else if (alertLevel == 2)
                {
                    error = true;
                }
                else
                {
                    if (cause == null)
                    {
                        Log.Debug(description);
                    }
                    else
                    {
                        Log.Debug(description, cause);
                    }
                }

                if (error && OnError != null)
                {
                    OnError(new Exception(description));
                }
            }
        }

        /// <summary>
        /// Inform peer on an alert that was received.
        /// </summary>
        /// <param name="alertLevel">Alert level.</param>
        /// <param name="alertDescription">Alert description.</param>
        public override void NotifyAlertReceived(byte alertLevel, byte alertDescription)
        {
            if (!Closed)
            {
                bool error = false;
                // Uses the same classification as NotifyAlertRaised, for alerts sent by the
                // client. There is no message or cause, and a warning with description 0 is logged
                // as the client closing the connection.
                string description = string.Format("DTLS server received alert. (Level: {0}, Description: {1})", alertLevel.ToString(), alertDescription.ToString());
                if (alertLevel == 1)
                {
                    if (alertDescription == 0)
                    {
                        description = "Remote DTLS client closed connection.";
                        Log.Debug(description);

                        error = false;
                    }
                    else
                    {
                        Log.Warn(description);
                    }
                }
                else if (alertLevel == 2)
                {
                    error = true;
                }
                else
                {
                    Log.Debug(description);
                }

                if (error && OnError != null)
                {
                    OnError(new Exception(description));
                }
            }
        }

        /// <summary>
        /// The preferred cipher suites for this server. These will be used by BouncyCastle to match a cipher suite to send back in the
        /// ServerHello accoring to its list of preferred cipher suites.
        /// </summary>
        /// <returns>The server's preferred and supported list of cipher suites.</returns>
        protected override int[] GetCipherSuites()
        {
            // Order is kept, so the suites are offered for matching in the order
            // PreferredCipherSuites lists them. A suite ConvertCipherSuite does not recognise
            // appears in the list as -1. PreferredCipherSuites must be non-null.
            var length = PreferredCipherSuites.Length;
            int[] list = new int[length];
            for (var i = 0; i < length; i++)
            {
                list[i] = ConvertCipherSuite(PreferredCipherSuites[i]);
            }
            return list;
        }

        /// <summary>
        /// Maps each DtlsCipherSuite to its TLS cipher suite code. Aes128Sha and RsaAes128Sha share
        /// one code, as do Aes128GcmSha256 and RsaAes128GcmSha256. Any value not listed returns -1.
        /// </summary>
        private static int ConvertCipherSuite(DtlsCipherSuite cipherSuite)
        {
            if (cipherSuite == DtlsCipherSuite.Aes128Sha || cipherSuite == DtlsCipherSuite.RsaAes128Sha)
            {
                return CipherSuite.TLS_RSA_WITH_AES_128_CBC_SHA;
            }
            else if (cipherSuite == DtlsCipherSuite.DhRsaAes128Sha)
            {
                return CipherSuite.TLS_DH_RSA_WITH_AES_128_CBC_SHA;
            }
            else if (cipherSuite == DtlsCipherSuite.EcdhRsaAes128Sha)
            {
                return CipherSuite.TLS_ECDH_RSA_WITH_AES_128_CBC_SHA;
            }
            else if (cipherSuite == DtlsCipherSuite.DheRsaAes128Sha)
            {
                return CipherSuite.TLS_DHE_RSA_WITH_AES_128_CBC_SHA;
            }
            else if (cipherSuite == DtlsCipherSuite.EcdheRsaAes128Sha)
            {
                return CipherSuite.TLS_ECDHE_RSA_WITH_AES_128_CBC_SHA;
            }
            else if (cipherSuite == DtlsCipherSuite.EcdheEcdsaAes128Sha)
            {
                return CipherSuite.TLS_ECDHE_ECDSA_WITH_AES_128_CBC_SHA;
            }
            else if (cipherSuite == DtlsCipherSuite.Aes128GcmSha256 || cipherSuite == DtlsCipherSuite.RsaAes128GcmSha256)
            {
                return CipherSuite.TLS_RSA_WITH_AES_128_GCM_SHA256;
            }
            else if (cipherSuite == DtlsCipherSuite.DhRsaAes128GcmSha256)
            {
                return CipherSuite.TLS_DH_RSA_WITH_AES_128_GCM_SHA256;
            }
            else if (cipherSuite == DtlsCipherSuite.EcdhRsaAes128GcmSha256)
            {
                return CipherSuite.TLS_ECDH_RSA_WITH_AES_128_GCM_SHA256;
            }
            else if (cipherSuite == DtlsCipherSuite.DheRsaAes128GcmSha256)
            {
                return CipherSuite.TLS_DHE_RSA_WITH_AES_128_GCM_SHA256;
            }
            else if (cipherSuite == DtlsCipherSuite.EcdheRsaAes128GcmSha256)
            {
                return CipherSuite.TLS_ECDHE_RSA_WITH_AES_128_GCM_SHA256;
            }
            else if (cipherSuite == DtlsCipherSuite.EcdheEcdsaAes128GcmSha256)
            {
                return CipherSuite.TLS_ECDHE_ECDSA_WITH_AES_128_GCM_SHA256;
            }
            else if (cipherSuite == DtlsCipherSuite.RsaAes128CbcSha256)
            {
                return CipherSuite.TLS_RSA_WITH_AES_128_CBC_SHA256;
            }
            else if (cipherSuite == DtlsCipherSuite.EcdheRsaAes128CbcSha256)
            {
                return CipherSuite.TLS_ECDHE_RSA_WITH_AES_128_CBC_SHA256;
            }
            else if (cipherSuite == DtlsCipherSuite.EcdheEcdsaAes128CbcSha256)
            {
                return CipherSuite.TLS_ECDHE_ECDSA_WITH_AES_128_CBC_SHA256;
            }
            return -1;
        }

        /// <summary>
        /// Gets the client certificate request parameters.
        /// </summary>
        /// <returns>The certificate request.</returns>
        public override CertificateRequest GetCertificateRequest()
        {
            // Only RSA-signing client certificates are requested, matching the rsa_sign check in
            // ClientAuthentication. The signature algorithm list is included only when the
            // negotiated server version allows that extension; otherwise it stays null. The
            // certificate authorities list is always null.
            var certificateTypes = new byte[] { ClientCertificateType.rsa_sign };
            IList serverSigAlgs = null;
            if (TlsUtilities.IsSignatureAlgorithmsExtensionAllowed(mServerVersion))
            {
                serverSigAlgs = TlsUtilities.GetDefaultSupportedSignatureAlgorithms();
            }
            return new CertificateRequest(certificateTypes, serverSigAlgs, null);
        }

        /// <summary>
        /// Notify the peer of the certificate to use for authenticating them.
        /// </summary>
        /// <param name="clientCertificate">Client certificate.</param>
        public override void NotifyClientCertificate(Certificate clientCertificate)
        {
            // Performs the same check as the client side: a missing or empty certificate gives
            // bad_certificate, and an unknown algorithm name or a fingerprint mismatch gives
            // access_denied. Only the first certificate is hashed.
            if (clientCertificate == null)
            {
                throw new TlsFatalAlert(AlertDescription.bad_certificate);
            }
            X509CertificateStructure[] certList = clientCertificate.GetCertificateList();
            if (certList == null || certList.Length == 0)
            {
                throw new TlsFatalAlert(AlertDescription.bad_certificate);
            }
            X509CertificateStructure certificate = certList[0];

            // Check fingerprint.
            string certificateFingerprint = null;
            switch (RemoteFingerprintAlgorithm.ToLower())
            {
                case "sha2":
                case "sha256":
                case "sha-256":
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
            // Colons are stripped and case is ignored, so an expected "0A:1B" matches a computed
            // "0a1b".
            if (certificateFingerprint.ToLower() != RemoteFingerprint.Replace(":", "").ToLower())
            {
                throw new TlsFatalAlert(AlertDescription.access_denied);
            }

            // A certificate that cannot be parsed into a DtlsCertificate is logged and skipped.
            // The client is still accepted, because the fingerprint already matched.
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
                OnRemoteCertificate(remoteCertificate);
            }
        }

        /// <summary>
        /// Overrides the max protocol version.
        /// </summary>
        protected override ProtocolVersion MaximumVersion
        {
            // Any MaxVersion other than Dtls10 allows DTLS 1.2.
            get { return MaxVersion == DtlsProtocolVersion.Dtls10 ? ProtocolVersion.DTLSv10 : ProtocolVersion.DTLSv12; }
        }

        /// <summary>
        /// Overrides the min protocol version.
        /// </summary>
        protected override ProtocolVersion MinimumVersion
        {
            // Any MinVersion other than Dtls12 allows DTLS 1.0.
            get { return MinVersion == DtlsProtocolVersion.Dtls12 ? ProtocolVersion.DTLSv12 : ProtocolVersion.DTLSv10; }
        }

        /// <summary>
        /// Parses the clients extensions in their hello packet.
        /// </summary>
        /// <param name="clientExtensions">Client extensions.</param>
        public override void ProcessClientExtensions(IDictionary clientExtensions)
        {
            // The base class processes the client's extensions first; use_srtp is then handled
            // only if this server was given protection profiles.
            base.ProcessClientExtensions(clientExtensions);
            if (clientExtensions != null && SupportedSrtpProtectionProfiles != null)
            {
                UseSrtpData useSrtpData = TlsSRTPUtils.GetUseSrtpExtension(clientExtensions);
                if (useSrtpData != null)
                {
                    if (useSrtpData.ProtectionProfiles == null || useSrtpData.ProtectionProfiles.Length == 0)
                    {
                        // A use_srtp extension that lists no profiles aborts the handshake with
                        // decode_error.
                        throw new TlsFatalAlert(AlertDescription.decode_error);
                    }

                    ClientSrtpProtectionProfiles = useSrtpData.ProtectionProfiles;

                    // Here we select which SRTP protection profile suite to use. The client has already sent us 
                    // a list of what it supports so we need to check for a match.
                    if (!SelectSrtpProtectionProfile())
                    {
                        // With no common profile the handshake is not aborted. OnError is raised,
                        // SelectedSrtpProtectionProfile stays -1, and the ServerHello carries no
                        // use_srtp extension.
                        if (OnError != null)
                        {
                            OnError(new Exception("DTLS server could not select an SRTP protection profile."));
                        }
                    }
                }
            }
        }

        /// <summary>
        /// The outer loop runs over the server's own list, so server preference wins: with
        /// supported {1, 7} and client {7, 1}, profile 1 is selected. Returns false when nothing
        /// matches, leaving the selection unchanged.
        /// </summary>
        private bool SelectSrtpProtectionProfile()
        {
            foreach (var spp in SupportedSrtpProtectionProfiles)
            {
                foreach (var cpp in ClientSrtpProtectionProfiles)
                {
                    if (cpp == spp)
                    {
                        SelectedSrtpProtectionProfile = cpp;
                        return true;
                    }
                }
            }

            return false;
        }

        /// <summary>
        /// Provides the server extensions in the ServerHello.
        /// </summary>
        /// <returns>Server extensions.</returns>
        public override IDictionary GetServerExtensions()
        {
            // Starts from the base class's extensions, creating an empty dictionary if there are
            // none, so use_srtp can be added.
            IDictionary extensions = TlsExtensionsUtilities.EnsureExtensionsInitialised(base.GetServerExtensions());

            // Add the SRTP protection profile. 
            if (SelectedSrtpProtectionProfile >= 0 && SupportedSrtpProtectionProfiles != null)
            {
                // The reply names exactly the one selected profile, with an empty MKI value.
                TlsSRTPUtils.AddUseSrtpExtension(extensions, new UseSrtpData(new int[] { SelectedSrtpProtectionProfile }, TlsUtilities.EmptyBytes));
            }

            return extensions;
        }

        /// <summary>
        /// Gets the DTLS server certificate to use for encryption.
        /// </summary>
        /// <returns></returns>
        protected override TlsEncryptionCredentials GetRsaEncryptionCredentials()
        {
            // Used by BouncyCastle for RSA key-exchange suites. The stored RsaKey components are
            // read as unsigned magnitudes (sign 1) into BouncyCastle CRT key parameters, and the
            // certificate bytes are reframed so Parse accepts them.
            Log.Debug("Generating DTLS 'server certificate' message.");

            // Client may want an Rsa certificate to authenticate us. NB: This is an encryption certificate!
            RsaPrivateCrtKeyParameters x = new RsaPrivateCrtKeyParameters(
                new BigInteger(1, ((RsaKey)Certificate.Key).Modulus),
                new BigInteger(1, ((RsaKey)Certificate.Key).PublicExponent),
                new BigInteger(1, ((RsaKey)Certificate.Key).PrivateExponent),
                new BigInteger(1, ((RsaKey)Certificate.Key).Prime1),
                new BigInteger(1, ((RsaKey)Certificate.Key).Prime2),
                new BigInteger(1, ((RsaKey)Certificate.Key).Exponent1),
                new BigInteger(1, ((RsaKey)Certificate.Key).Exponent2),
                new BigInteger(1, ((RsaKey)Certificate.Key).Coefficient));

            Certificate cert;
            var certificateBytes = Certificate.GetBytes();
            using (var byteStream = new MemoryStream())
            {
                // NOTE: Without this we get a bad_input_variable exception on b/g
                // calls to TlsUtilities.ReadUint24() in Certificate.Parse when the
                // byte[] didn't explicitly have these bytes at the start.
                int length = certificateBytes.Length;
                // Frames the raw certificate as a TLS Certificate message body: the total list
                // length (certificate length + 3 for its own length field), then the certificate
                // length, then its bytes.
                TlsUtilities.WriteUint24(length + 3, byteStream);
                TlsUtilities.WriteUint24(length, byteStream);

                byteStream.Write(certificateBytes, 0, certificateBytes.Length);
                byteStream.Seek(0, SeekOrigin.Begin);
                cert = Org.BouncyCastle.Crypto.Tls.Certificate.Parse(byteStream);
            }

            // This was the server cert message
            return new DefaultTlsEncryptionCredentials(mContext, cert, x);
        }

        /// <summary>
        /// Gets the DTLS server certificate to use for encryption.
        /// </summary>
        /// <returns></returns>
        protected override TlsSignerCredentials GetRsaSignerCredentials()
        {
            // Parse the signature algorithms from the client hello and check that we have a match.
            SignatureAndHashAlgorithm algorithm = null;
            // mSupportedSignatureAlgorithms comes from the client hello through the base class.
            // When the client sent none, it is null and algorithm stays null. Otherwise the first
            // RSA entry in the client's order is used.
            IList sigAlgs = mSupportedSignatureAlgorithms;
            if (sigAlgs != null)
            {
                foreach (SignatureAndHashAlgorithm alg in sigAlgs)
                {
                    if (alg.Signature == SignatureAlgorithm.rsa)
                    {
                        algorithm = alg;
                        break;
                    }
                }

                if (algorithm == null)
                {
                    // A client list with no RSA entry leaves no RSA signer credentials for this
                    // handshake.
                    return null;
                }
            }

            // Client may want an Rsa certificate to authenticate us. NB: This is an encryption certificate!
            RsaPrivateCrtKeyParameters x = new RsaPrivateCrtKeyParameters(
                new BigInteger(1, ((RsaKey)Certificate.Key).Modulus),
                new BigInteger(1, ((RsaKey)Certificate.Key).PublicExponent),
                new BigInteger(1, ((RsaKey)Certificate.Key).PrivateExponent),
                new BigInteger(1, ((RsaKey)Certificate.Key).Prime1),
                new BigInteger(1, ((RsaKey)Certificate.Key).Prime2),
                new BigInteger(1, ((RsaKey)Certificate.Key).Exponent1),
                new BigInteger(1, ((RsaKey)Certificate.Key).Exponent2),
                new BigInteger(1, ((RsaKey)Certificate.Key).Coefficient));

            Certificate cert;
            var certificateBytes = Certificate.GetBytes();
            using (var byteStream = new MemoryStream())
            {
                // NOTE: Without this we get a bad_input_variable exception on b/g
                // calls to TlsUtilities.ReadUint24() in Certificate.Parse when the
                // byte[] didn't explicitly have these bytes at the start.
                int length = certificateBytes.Length;
                // Uses the same 24-bit framing as the encryption credentials, so an 800-byte
                // certificate is preceded by 803 and then 800.
                TlsUtilities.WriteUint24(length + 3, byteStream);
                TlsUtilities.WriteUint24(length, byteStream);

                byteStream.Write(certificateBytes, 0, certificateBytes.Length);
                byteStream.Seek(0, SeekOrigin.Begin);
                cert = Org.BouncyCastle.Crypto.Tls.Certificate.Parse(byteStream);
            }

            // This was the server cert message
            return new DefaultTlsSignerCredentials(mContext, cert, x, algorithm);
        }
    }

    internal partial class ServerProtocol : Org.BouncyCastle.Crypto.Tls.DtlsServerProtocol
    {
        /// <summary>
        /// Each instance gives the base protocol its own SecureRandom.
        /// </summary>
        public ServerProtocol() : base(new SecureRandom())
        {
        }

        /// <summary>
        /// This and every override below logs the handshake message, then delegates unchanged to
        /// DtlsServerProtocol, so all message handling stays in the base class.
        /// </summary>
        protected override void ProcessCertificateVerify(Org.BouncyCastle.Crypto.Tls.DtlsServerProtocol.ServerHandshakeState state, byte[] body, TlsHandshakeHash prepareFinishHash)
        {
            Log.Debug("Processing DTLS 'certificate verify' message.");
            base.ProcessCertificateVerify(state, body, prepareFinishHash);
        }

        protected override void ProcessClientCertificate(Org.BouncyCastle.Crypto.Tls.DtlsServerProtocol.ServerHandshakeState state, byte[] body)
        {
            Log.Debug("Processing DTLS 'client certificate' message.");
            base.ProcessClientCertificate(state, body);
        }

        protected override void ProcessClientHello(Org.BouncyCastle.Crypto.Tls.DtlsServerProtocol.ServerHandshakeState state, byte[] body)
        {
            Log.Debug("Processing DTLS 'client hello' message.");
            base.ProcessClientHello(state, body);
        }

        protected override void ProcessClientKeyExchange(Org.BouncyCastle.Crypto.Tls.DtlsServerProtocol.ServerHandshakeState state, byte[] body)
        {
            Log.Debug("Processing DTLS 'client key exchange' message.");
            base.ProcessClientKeyExchange(state, body);
        }

        protected override void ProcessFinished(byte[] body, byte[] expected_verify_data)
        {
            Log.Debug("Processing DTLS 'finished' message.");
            base.ProcessFinished(body, expected_verify_data);
        }

        protected override byte[] GenerateCertificateRequest(Org.BouncyCastle.Crypto.Tls.DtlsServerProtocol.ServerHandshakeState state, CertificateRequest certificateRequest)
        {
            Log.Debug("Generating DTLS 'certificate request' message.");
            return base.GenerateCertificateRequest(state, certificateRequest);
        }

        protected override byte[] GenerateCertificateStatus(Org.BouncyCastle.Crypto.Tls.DtlsServerProtocol.ServerHandshakeState state, CertificateStatus certificateStatus)
        {
            Log.Debug("Generating DTLS 'certificate status' message.");
            return base.GenerateCertificateStatus(state, certificateStatus);
        }

        protected override byte[] GenerateNewSessionTicket(Org.BouncyCastle.Crypto.Tls.DtlsServerProtocol.ServerHandshakeState state, NewSessionTicket newSessionTicket)
        {
            Log.Debug("Generating DTLS 'new session ticket' message.");
            return base.GenerateNewSessionTicket(state, newSessionTicket);
        }

        protected override byte[] GenerateServerHello(Org.BouncyCastle.Crypto.Tls.DtlsServerProtocol.ServerHandshakeState state)
        {
            Log.Debug("Generating DTLS 'server hello' message.");
            return base.GenerateServerHello(state);
        }
    }
}
