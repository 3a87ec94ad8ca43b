/*
 * Wraps an inner transport in a DTLS session and exports the negotiated SRTP keys and salts. The
 * caller sets local and remote DTLS parameters, which fixes the local role, then calls Start.
 * Start builds either a DTLS server or a DTLS client and runs the handshake on a separate thread.
 * Outgoing handshake records go through SendEncryptedData to the inner transport, and incoming
 * records enter through ProcessReceive. Application data sent before the handshake finishes is
 * queued and flushed once the state becomes Connected. A caller-supplied lock guards every state
 * change, and Closed and Failed are final states.
 */
using System;
using System.Collections.Generic;

namespace VALMEBEX.IceLink.Dtls
{
    internal class Transport :
        VALMEBEX.IceLink.Transport
    {
        private static ILog _log = Log.GetLogger(typeof(Transport));

        /// <summary>
        /// Cipher suites that can be used when the first local certificate holds an RSA key;
        /// FilterCipherSuites checks against this list.
        /// </summary>
        private static DtlsCipherSuite[] _RsaCipherSuites = new DtlsCipherSuite[]
        {
            DtlsCipherSuite.RsaAes128Sha,
            DtlsCipherSuite.EcdheRsaAes128Sha,
            DtlsCipherSuite.RsaAes128GcmSha256,
            DtlsCipherSuite.EcdheRsaAes128GcmSha256,
            DtlsCipherSuite.RsaAes128CbcSha256,
            DtlsCipherSuite.EcdheRsaAes128CbcSha256
        };

        /// <summary>
        /// Cipher suites that can be used when the first local certificate holds an ECDSA key.
        /// </summary>
        private static DtlsCipherSuite[] _EcdsaCipherSuites = new DtlsCipherSuite[]
        {
            DtlsCipherSuite.EcdheEcdsaAes128Sha,
            DtlsCipherSuite.EcdheEcdsaAes128GcmSha256,
            DtlsCipherSuite.EcdheEcdsaAes128CbcSha256
        };

        public bool StopOnConnected { get; set; }

        public Error Error { get; private set; }

        /// <summary>
        /// Exported key block set by the OnKeyingMaterialAvailable callback; it stays null until
        /// the DTLS engine reports it, so the four key and salt getters return null until then.
        /// </summary>
        private DataBuffer _KeyingMaterial;
        private int _SelectedSrtpProtectionProfile;
        private DtlsCertificate[] _LocalCertificates;
        private List<DtlsCertificate> _RemoteCertificates = new List<DtlsCertificate>();
        private DtlsParameters _LocalParameters;
        private DtlsParameters _RemoteParameters;

        /// <summary>
        /// Supplied by the caller rather than created here, so state changes are serialized with
        /// any other code that locks the same object.
        /// </summary>
        private object _Lock;
        private string _ConnectionId;
        private IClient _DtlsClient;
        private IServer _DtlsServer;
        private DtlsProtocolVersion _ClientVersion;
        private DtlsProtocolVersion _ServerMinVersion;
        private DtlsProtocolVersion _ServerMaxVersion;
        private DtlsCipherSuite[] _CipherSuites;
        private DtlsRole _PreferredRole;
        /// <summary>
        /// Stopwatch timestamp of the most recent state change, used only to log how long
        /// Connecting took to become Connected.
        /// </summary>
        private long _LastStateChangeSystemTimestamp;
        /// <summary>
        /// Plaintext buffers accepted by Send while New or Connecting; ProcessDtlsFinished flushes
        /// it, and a move to Failed or Closed clears it.
        /// </summary>
        private List<DataBuffer> _SendQueue = new List<DataBuffer>();

        public string Id { get; private set; }

        /// <summary>
        /// Once cleared, SendEncryptedData finds no inner transport and silently drops outgoing
        /// DTLS records.
        /// </summary>
        public void DisableInnerTransport()
        {
            InnerTransport = null;
        }

        public DataBuffer LocalKey
        {
            // The 60-byte block follows the DTLS-SRTP layout: client key at 0–15, server key at
            // 16–31, client salt at 32–45, server salt at 46–59. The local key is the server's
            // half when this side runs the server, and the client's half otherwise.
            get
            {
                if (_KeyingMaterial == null)
                {
                    return null;
                }
                if (_DtlsServer != null)
                {
                    return _KeyingMaterial.Subset(16, 16);
                }
                else
                {
                    return _KeyingMaterial.Subset(0, 16);
                }
            }
        }

        public DataBuffer RemoteKey
        {
            // This is the mirror of LocalKey: a server reads the client key at offset 0, and a
            // client reads the server key at offset 16.
            get
            {
                if (_KeyingMaterial == null)
                {
                    return null;
                }
                if (_DtlsServer != null)
                {
                    return _KeyingMaterial.Subset(0, 16);
                }
                else
                {
                    return _KeyingMaterial.Subset(16, 16);
                }
            }
        }

        public DataBuffer LocalSalt
        {
            // Salts are 14 bytes each; the server's salt starts at 46 (32 + 14), and the client's
            // starts at 32, just after both 16-byte keys.
            get
            {
                if (_KeyingMaterial == null)
                {
                    return null;
                }
                if (_DtlsServer != null)
                {
                    return _KeyingMaterial.Subset(46, 14);
                }
                else
                {
                    return _KeyingMaterial.Subset(32, 14);
                }
            }
        }

        public DataBuffer RemoteSalt
        {
            // This is the mirror of LocalSalt, so the peer's salt comes from the other 14-byte
            // slot.
            get
            {
                if (_KeyingMaterial == null)
                {
                    return null;
                }
                if (_DtlsServer != null)
                {
                    return _KeyingMaterial.Subset(32, 14);
                }
                else
                {
                    return _KeyingMaterial.Subset(46, 14);
                }
            }
        }

        /// <summary>
        /// This is zero until DoDtls copies the profile chosen by the completed handshake from the
        /// server or client.
        /// </summary>
        public int SelectedSrtpProtectionProfile
        {
            get { return _SelectedSrtpProtectionProfile; }
        }

        public VALMEBEX.IceLink.Transport InnerTransport { get; private set; }

        /// <summary>
        /// Only the first local certificate is given to the DTLS engine and used for cipher-suite
        /// filtering and stats; any others only add fingerprints to LocalParameters.
        /// </summary>
        private DtlsCertificate _LocalCertificate
        {
            get { return Utility.FirstOrDefault<DtlsCertificate>(_LocalCertificates); }
        }

        public DtlsCertificate[] LocalCertificates
        {
            get { return _LocalCertificates; }
        }

        internal DtlsCertificate RemoteCertificate
        {
            get { return Utility.FirstOrDefault<DtlsCertificate>(_RemoteCertificates); }
        }

        internal DtlsCertificate[] RemoteCertificates
        {
            // Returns a copy, so callers cannot change the list that the certificate callbacks
            // append to.
            get { return _RemoteCertificates.ToArray(); }
        }

        public DtlsParameters LocalParameters
        {
            // Built lazily on first read and then cached: each local certificate gets a SHA-256
            // fingerprint, and the role starts as Auto with the preferred role attached for later
            // negotiation.
            get
            {
                if (_LocalParameters == null)
                {
                    var fingerprints = new DtlsFingerprint[_LocalCertificates.Length];
                    for (var ii = 0; ii < _LocalCertificates.Length; ii++)
                    {
                        fingerprints[ii] = _LocalCertificates[ii].CalculateFingerprint(Fingerprint.Sha256Algorithm);
                    }
                    _LocalParameters = new DtlsParameters(DtlsRole.Auto, fingerprints, _PreferredRole);
                }
                return _LocalParameters;
            }
            internal set { _LocalParameters = value; }
        }

        public DtlsParameters RemoteParameters
        {
            get { return _RemoteParameters; }
            // The value is stored before the role check runs. Equal roles throw; otherwise the
            // remote role is overwritten with the result of LocalParameters.Negotiate, which
            // decides which side acts as server.
            internal set
            {
                if (LocalParameters == null)
                {
                    throw new Exception("Cannot set remote DTLS parameters. Local DTLS parameters are not set.");
                }
                _RemoteParameters = value;
                if (LocalParameters.Role == RemoteParameters.Role)
                {
                    throw new Exception(string.Format("Cannot set remote DTLS parameters. Remote DTLS role matches local DTLS role: {0}", LocalParameters.Role.ToString()));
                }
                RemoteParameters.Role = LocalParameters.Negotiate(RemoteParameters.Role);
            }
        }

        public EncryptionMode[] EncryptionModes { get; internal set; }

        /// <summary>
        /// Only stores the configuration; no DTLS objects exist until Start runs, and the version
        /// and cipher settings are split by role there.
        /// </summary>
        public Transport(object lockObject, string connectionId, VALMEBEX.IceLink.Transport innerTransport, DtlsCertificate[] localCertificates, DtlsCipherSuite[] cipherSuites, DtlsProtocolVersion serverMinVersion, DtlsProtocolVersion serverMaxVersion, DtlsProtocolVersion clientVersion, DtlsRole preferredRole)
        {
            _Lock = lockObject;
            _ConnectionId = connectionId;
            Id = Utility.GenerateId();
            if (innerTransport == null)
            {
                throw new Exception("Inner transport cannot be null.");
            }
            if (localCertificates == null)
            {
                throw new Exception("Local certificates cannot be null.");
            }
            _State = TransportState.New;
            InnerTransport = innerTransport;
            _LocalCertificates = localCertificates;
            _ClientVersion = clientVersion;
            _ServerMinVersion = serverMinVersion;
            _ServerMaxVersion = serverMaxVersion;
            _CipherSuites = cipherSuites;
            _PreferredRole = preferredRole;
        }

        /// <summary>
        /// Keeps only the input suites that match the first local certificate's key type, in their
        /// original order. For example, an RSA key with [EcdheEcdsaAes128Sha, RsaAes128Sha] gives
        /// [RsaAes128Sha]. A key that is neither RSA nor ECDSA gives an empty array.
        /// </summary>
        private DtlsCipherSuite[] FilterCipherSuites(DtlsCipherSuite[] cipherSuites)
        {
            var key = _LocalCertificate.Key;
            var useRsa = key.Type == AsymmetricKeyType.Rsa;
            var useEcdsa = key.Type == AsymmetricKeyType.Ecdsa;
            var cipherSuiteList = new List<DtlsCipherSuite>();
            foreach (var cipherSuite in cipherSuites)
            {
                if (useRsa && IsCompatible(cipherSuite, AsymmetricKeyType.Rsa))
                {
                    cipherSuiteList.Add(cipherSuite);
                }
                if (useEcdsa && IsCompatible(cipherSuite, AsymmetricKeyType.Ecdsa))
                {
                    cipherSuiteList.Add(cipherSuite);
                }
            }
            return cipherSuiteList.ToArray();
        }

        /// <summary>
        /// A linear search of the small static table for the given key type; any other key type is
        /// never compatible.
        /// </summary>
        private static bool IsCompatible(DtlsCipherSuite cipherSuite, AsymmetricKeyType keyType)
        {
            if (keyType == AsymmetricKeyType.Rsa)
            {
                foreach (var suite in _RsaCipherSuites)
                {
                    if (suite == cipherSuite)
                    {
                        return true;
                    }
                }
            }
            else if (keyType == AsymmetricKeyType.Ecdsa)
            {
                foreach (var suite in _EcdsaCipherSuites)
                {
                    if (suite == cipherSuite)
                    {
                        return true;
                    }
                }
            }
            return false;
        }

        public bool ClosingShouldNotTriggerGlobalNonGracefulShutdown { get; set; }

        /// <summary>
        /// Only Closed counts as closed; a transport in Failed reports false here even though it
        /// can no longer send.
        /// </summary>
        public override bool IsClosed
        {
            get { return State == TransportState.Closed; }
        }

        public event Action1<Transport> OnStateChange;

        private TransportState _State;
        /// <summary>
        /// All changes run under _Lock. Setting the current value does nothing, and once the state
        /// is Closed or Failed every later assignment is ignored, so a transport cannot leave a
        /// terminal state.
        /// </summary>
        public TransportState State
        {
            get { return _State; }
            set
            {
                lock (_Lock)
                {
                    if (value != _State)
                    {
                        if (_State == TransportState.Closed || _State == TransportState.Failed)
                        {
                            // closed and failed are terminal states...
                            return;
                        }

                        // These messages are only formatted when debug logging is on, to avoid
                        // building strings on every transition.
                        if (_log.IsDebugEnabled)
                        {
                            if (_State == TransportState.Connecting && value == TransportState.Connected)
                            {
                                // The elapsed stopwatch ticks since the last state change are
                                // divided by Constants.TicksPerMillisecond, giving the handshake
                                // time in whole milliseconds.
                                var connectTimeMs = (int)((ManagedStopwatch.GetTimestamp() - _LastStateChangeSystemTimestamp) / Constants.TicksPerMillisecond);
                                _log.Debug(Id, string.Format("DTLS transport took {0}ms to secure connection {1}.", connectTimeMs.ToString(), _ConnectionId));
                            }

                            if (value == TransportState.Failed && Error != null)
                            {
                                _log.Debug(Id, string.Format("Setting DTLS transport state to {0} for connection {1}. ({2})", value.ToString().ToLower(), _ConnectionId, Error.Code.ToString()), Error.Exception);
                            }
                            else
                            {
                                _log.Debug(Id, string.Format("Setting DTLS transport state to {0} for connection {1}.", value.ToString().ToLower(), _ConnectionId));
                            }
                        }

                        // The timestamp is reset on every transition, so the next
                        // Connecting-to-Connected measurement starts from entry into Connecting.
                        _State = value;
                        _LastStateChangeSystemTimestamp = ManagedStopwatch.GetTimestamp();

                        // Entering a terminal state tears down in a fixed order: queued data is
                        // discarded, the DTLS engine is closed, and the inner transport and remote
                        // parameters are released. The remote parameters are cleared, so
                        // UpdateStats stops reporting the remote certificate after this point.
                        if (value == TransportState.Failed || value == TransportState.Closed)
                        {
                            _SendQueue.Clear();

                            if (_DtlsServer != null)
                            {
                                _DtlsServer.Close();
                            }
                            else if (_DtlsClient != null)
                            {
                                _DtlsClient.Close();
                            }

                            InnerTransport = null;

                            _RemoteParameters = null;
                        }

                        // raise OnStateChange
                        var localOnStateChange = OnStateChange;
                        // The handler is copied to a local before the null check and called while
                        // _Lock is still held, so the handler runs inside the lock.
                        if (localOnStateChange != null)
                        {
                            localOnStateChange(this);
                        }
                    }
                }
            }
        }

        private ManagedThread _DtlsHandshakeThread;

        /// <summary>
        /// Returns false without any change unless the state is New, Closed or Failed. Both
        /// parameter sets must exist, which in practice means RemoteParameters has been set. The
        /// engine is created under the lock, and the handshake itself runs on a new thread.
        /// </summary>
        public bool Start()
        {
            lock (_Lock)
            {
                if (_State != TransportState.New && _State != TransportState.Closed && _State != TransportState.Failed)
                {
                    return false;
                }

                if (LocalParameters == null)
                {
                    throw new Exception("Cannot start DTLS transport. Local DTLS parameters are not set.");
                }
                if (RemoteParameters == null)
                {
                    throw new Exception("Cannot start DTLS transport. Remote DTLS parameters are not set.");
                }

                State = TransportState.Connecting;

                // Each configured EncryptionMode becomes an SRTP profile code in the same order;
                // with no modes set, null is passed and no profiles are offered.
                int[] srtpProtectionProfiles = null;

                var encryptionModes = EncryptionModes;
                if (encryptionModes != null)
                {
                    srtpProtectionProfiles = new int[encryptionModes.Length];
                    for (var ii = 0; ii < encryptionModes.Length; ii++)
                    {
                        srtpProtectionProfiles[ii] = GetSrtpProtectionProfile(encryptionModes[ii]);
                    }
                }

                // The role here has already been negotiated through the RemoteParameters setter;
                // an Auto role falls through to the exception below.
                if (LocalParameters.Role == DtlsRole.Server)
                {
                    // The server gets the cipher list filtered against its certificate key and
                    // accepts a version range. The remote fingerprint is passed so the engine can
                    // check the peer certificate. SendEncryptedData is its only path to the
                    // network.
                    _DtlsServer = VALMEBEX.IceLink.Dtls.Factory.Server(
                        Id,
                        _LocalCertificate,
                        FilterCipherSuites(_CipherSuites),
                        _ServerMinVersion,
                        _ServerMaxVersion,
                        RemoteParameters.Fingerprint,
                        srtpProtectionProfiles,
                        (cert) =>
                        {
                            // store the remote certificate for later access
                            try
                            {
                                // A certificate that fails to parse is only logged; it does not
                                // stop the handshake.
                                var remoteCertificate = DtlsCertificate.ParseBytes(cert);
                                _RemoteCertificates.Add(remoteCertificate);
                            }
                            catch (Exception err)
                            {
                                _log.Error(Id, "Could not parse remote DTLS certificate.", err);
                            }
                        },
                        SendEncryptedData);
                    // Both callbacks are set before the handshake thread starts, so keying
                    // material and engine errors can be reported from the first record onward.
                    _DtlsServer.OnKeyingMaterialAvailable = (keyingMaterial) => ProcessKeyingMaterial(keyingMaterial);
                    _DtlsServer.OnError = (ex) => ProcessCoreDtlsError(ex);
                }
                else if (LocalParameters.Role == DtlsRole.Client)
                {
                    // The client uses the unfiltered cipher list and a single protocol version,
                    // unlike the server branch.
                    _DtlsClient = VALMEBEX.IceLink.Dtls.Factory.Client(
                        Id,
                        _LocalCertificate,
                        _CipherSuites,
                        _ClientVersion,
                        RemoteParameters.Fingerprint,
                        srtpProtectionProfiles,
                        (cert) =>
                        {
                            // store the remote certificate for later access
                            try
                            {
                                var remoteCertificate = DtlsCertificate.ParseBytes(cert);
                                _RemoteCertificates.Add(remoteCertificate);
                            }
                            catch (Exception err)
                            {
                                _log.Error(Id, "Could not parse remote DTLS certificate.", err);
                            }
                        },
                        SendEncryptedData);
                    _DtlsClient.OnKeyingMaterialAvailable = (keyingMaterial) => ProcessKeyingMaterial(keyingMaterial);
                    _DtlsClient.OnError = (ex) => ProcessCoreDtlsError(ex);
                }
                else
                {
                    throw new Exception("Local DTLS role has not been set prior to DTLS handshake.");
                }

                _DtlsHandshakeThread = new ManagedThread(DoDtls);
                _DtlsHandshakeThread.Start();

                return true;
            }
        }

        /// <summary>
        /// Runs on the handshake thread. The Open call of whichever engine exists supplies the
        /// outcome. A returned error sets Error and moves to Failed under the lock. Success records
        /// the chosen SRTP profile and then calls ProcessDtlsFinished. Any exception is reported as
        /// DtlsKeyExchangeFailed.
        /// </summary>
        private void DoDtls(ManagedThread thread)
        {
            try
            {
                _log.Debug(Id, "Starting DTLS key exchange.");
                Error error = null;
                if (_DtlsServer != null)
                {
                    _log.Debug(Id, "Accepting DTLS client connection.");
                    // The decrypted-data callback is attached before Open, so data decrypted
                    // during or right after the handshake reaches OnReceive.
                    _DtlsServer.OnDataDecrypted = (buffer) => ProcessDataDecrypted(buffer);
                    error = _DtlsServer.Open();
                    if (error == null)
                    {
                        _log.Debug(Id, "Accepted DTLS client connection.");
                        _SelectedSrtpProtectionProfile = _DtlsServer.SelectedSrtpProtectionProfile;
                    }
                    else
                    {
                        lock (_Lock)
                        {
                            Error = error;
                            State = TransportState.Failed;
                        }
                    }
                }
                else
                {
                    _log.Debug(Id, "Connecting to DTLS server.");
                    _DtlsClient.OnDataDecrypted = (buffer) => ProcessDataDecrypted(buffer);
                    error = _DtlsClient.Open();
                    if (error == null)
                    {
                        _log.Debug(Id, "Connected to DTLS server.");
                        _SelectedSrtpProtectionProfile = _DtlsClient.SelectedSrtpProtectionProfile;
                    }
                    else
                    {
                        lock (_Lock)
                        {
                            Error = error;
                            State = TransportState.Failed;
                        }
                    }
                }
                // Only a successful Open reaches this point; a failed Open has already moved to
                // Failed, so ProcessDtlsFinished is not called.
                if (error == null)
                {
                    _log.Debug(Id, "Completed DTLS key exchange.");
                    ProcessDtlsFinished();
                }
            }
            catch (Exception ex)
            {
                lock (_Lock)
                {
                    Error = new Error(ErrorCode.DtlsKeyExchangeFailed, ex);
                    State = TransportState.Failed;
                }
            }
        }

        /// <summary>
        /// Called by the engine's callback; the key and salt properties slice this buffer directly.
        /// </summary>
        private void ProcessKeyingMaterial(DataBuffer keyingMaterial)
        {
            _KeyingMaterial = keyingMaterial;
        }

        private void ProcessRemoteCertificate(DtlsCertificate certificate)
        {
            lock (_Lock)
            {
                _RemoteCertificates.Add(certificate);
            }
        }

        /// <summary>
        /// Each of the four encryption modes is turned into its SRTP profile name, and the name is
        /// then converted to the numeric profile code the DTLS engine expects.
        /// </summary>
        private static int GetSrtpProtectionProfile(EncryptionMode encryptionMode)
        {
            var protectionProfile = string.Empty;
            if (encryptionMode == EncryptionMode.Aes128Strong)
            {
                protectionProfile = VALMEBEX.IceLink.Srtp.ProtectionProfile.Aes128CmHmacSha180ProtectionProfileString;
            }
            if (encryptionMode == EncryptionMode.Aes128Weak)
            {
                protectionProfile = VALMEBEX.IceLink.Srtp.ProtectionProfile.Aes128CmHmacSha132ProtectionProfileString;
            }
            if (encryptionMode == EncryptionMode.NullStrong)
            {
                protectionProfile = VALMEBEX.IceLink.Srtp.ProtectionProfile.NullHmacSha180ProtectionProfileString;
            }
            if (encryptionMode == EncryptionMode.NullWeak)
            {
                protectionProfile = VALMEBEX.IceLink.Srtp.ProtectionProfile.NullHmacSha132ProtectionProfileString;
            }

            return VALMEBEX.IceLink.Srtp.ProtectionProfile.ProtectionProfileCodeFromString(protectionProfile);
        }

        /// <summary>
        /// If Stop closed the transport while the handshake was running, the transport stays Closed
        /// and the queue is not sent.
        /// </summary>
        private void ProcessDtlsFinished()
        {
            lock (_Lock)
            {
                if (State == TransportState.Closed)
                {
                    return;
                }

                State = TransportState.Connected;

                // Send now sees Connected and goes straight to the encryptor. Queued buffers keep
                // their order, and the nested lock inside Send is re-entered by the same thread.
                foreach (var buffer in _SendQueue)
                {
                    Send(buffer);
                }
                _SendQueue.Clear();
            }
        }

        /// <summary>
        /// Returns false if already Closed or Failed; otherwise the State setter does all teardown.
        /// </summary>
        public bool Stop()
        {
            lock (_Lock)
            {
                // if we're closed, die...
                if (State == TransportState.Closed || State == TransportState.Failed)
                {
                    return false;
                }

                // set state to closed...
                State = TransportState.Closed;

                return true;
            }
        }

        public bool ConnectionShouldStayAliveWhenClosed { get; set; }

        #region Send

        /// <summary>
        /// Every record the DTLS engine wants to send passes through here. On the server side it
        /// also records the last ChangeCipherSpec plus Finished flight, so ProcessReceive can
        /// resend it when the client retransmits.
        /// </summary>
        private void SendEncryptedData(DataBuffer data)
        {
            // process data to see if anything is special...
            if (_DtlsServer != null)  // client doesn't need to do this...
            {
                // Example with an outgoing flight [ChangeCipherSpec, Finished]: the first message
                // stores the ChangeCipherSpec and sets NextMessageDtlsFinished. The second message
                // is a Handshake record, so a buffer of both lengths is built with
                // ChangeCipherSpec first and kept as LastDtlsFinishedFlight.
                var messages = Message.ParseMultiple(data);
                foreach (var message in messages)
                {
                    // The flag is checked before the current message's type is examined, so only
                    // the message directly after a ChangeCipherSpec is treated as Finished.
                    if (NextMessageDtlsFinished)
                    {
                        var initialRxBuffer = (message.ContentType == ContentType.Handshake) ? message.Raw : null;
                        if (initialRxBuffer != null)
                        {
                            var initialRxFlight = DataBuffer.Allocate(LastDtlsChangeCipherSpec.Length + initialRxBuffer.Length);
                            BitAssistant.Copy(LastDtlsChangeCipherSpec.Data, LastDtlsChangeCipherSpec.Index, initialRxFlight.Data, initialRxFlight.Index, LastDtlsChangeCipherSpec.Length);
                            BitAssistant.Copy(initialRxBuffer.Data, initialRxBuffer.Index, initialRxFlight.Data, initialRxFlight.Index + LastDtlsChangeCipherSpec.Length, initialRxBuffer.Length);
                            LastDtlsFinishedFlight = initialRxFlight;
                        }
                        NextMessageDtlsFinished = false;
                    }

                    var changeCipherSpec = (message.ContentType == ContentType.ChangeCipherSpec) ? message.Raw : null;
                    if (changeCipherSpec != null)
                    {
                        NextMessageDtlsFinished = true;
                        if (messages.Length > 2)
                        {
                            _log.Warn(Id, "Outgoing DTLS flight with a Change Cipher Spec message contains more than two messages.");
                        }
                        LastDtlsChangeCipherSpec = changeCipherSpec;
                    }
                    else
                    {
                        // Any message that is not a ChangeCipherSpec clears the flag, so a
                        // Finished record is only captured when it comes right after the
                        // ChangeCipherSpec.
                        NextMessageDtlsFinished = false;
                    }
                }
            }

            // Records produced after teardown, or after DisableInnerTransport, are dropped instead
            // of raising an error.
            if (State != TransportState.Closed && State != TransportState.Failed)
            {
                var localInnerTransport = InnerTransport;
                if (localInnerTransport != null && !InnerTransport.IsClosed)
                {
                    localInnerTransport.Send(data);
                }
            }
        }

        /// <summary>
        /// Null buffers are ignored. Connected sends go straight to the encryptor without taking
        /// the lock. New and Connecting take the lock and check the state again, because the
        /// handshake may finish in between. Buffers sent in Closed or Failed are dropped.
        /// </summary>
        public override void Send(DataBuffer buffer)
        {
            if (buffer == null)
            {
                return;
            }

            if (State == TransportState.Connected)
            {
                SendToEncryptor(buffer);
                return;
            }

            if (State == TransportState.Connecting || State == TransportState.New)
            {
                lock (_Lock)
                {
                    if (State == TransportState.Connecting || State == TransportState.New)
                    {
                        _SendQueue.Add(buffer);
                    }
                    else if (State == TransportState.Connected)
                    {
                        SendToEncryptor(buffer);
                    }
                }
            }
        }

        /// <summary>
        /// Returns false only when no engine has been created, meaning Start never got past role
        /// selection.
        /// </summary>
        private bool SendToEncryptor(DataBuffer buffer)
        {
            if (_DtlsServer != null)
            {
                _DtlsServer.Send(buffer);
                return true;
            }
            else if (_DtlsClient != null)
            {
                _DtlsClient.Send(buffer);
                return true;
            }
            return false;
        }

        #endregion

        #region Receive

        /// <summary>
        /// Classifies by the first byte only: values from 20 to 63 are treated as DTLS records, and
        /// empty buffers and any other leading byte are rejected.
        /// </summary>
        public static bool IsDtls(DataBuffer data)
        {
            if (data.Length == 0)
            {
                return false;
            }
            var firstByte = data.Read8(0);
            if (firstByte < 20 || firstByte > 63)
            {
                return false;
            }
            return true;
        }

        public override event Action1<DataBuffer> OnReceive;

        /// <summary>
        /// Non-DTLS buffers are dropped here. A server first looks for a repeated ChangeCipherSpec
        /// from the peer and resends its stored final flight right away, and then hands the whole
        /// buffer to the engine.
        /// </summary>
        internal void ProcessReceive(DataBuffer buffer)
        {
            if (!IsDtls(buffer))
            {
                return;
            }

            if (_DtlsServer != null)
            {
                // snoop for duplicate finished messages, and resend immediately
                var messages = Message.ParseMultiple(buffer);
                foreach (var message in messages)
                {
                    var localLastDtlsFinishedFlight = LastDtlsFinishedFlight;
                    if (message.ContentType == ContentType.ChangeCipherSpec && localLastDtlsFinishedFlight != null)
                    {
                        InnerTransport.Send(localLastDtlsFinishedFlight);
                    }
                }

                _DtlsServer.Receive(buffer);
            }
            else if (_DtlsClient != null)
            {
                _DtlsClient.Receive(buffer);
            }
            else
            {
                // Data arriving before Start sets Error to DtlsNotReady but leaves the state
                // unchanged, and the buffer is discarded.
                lock (_Lock)
                {
                    Error = new Error(ErrorCode.DtlsNotReady, new Exception("Neither DTLS server nor client have been prepared."));
                    _log.Debug(Id, Error.GetDescription());
                }
                return;
            }
        }

        /// <summary>
        /// Last ChangeCipherSpec record sent by the server, kept so the following Finished can be
        /// prefixed with it.
        /// </summary>
        private DataBuffer LastDtlsChangeCipherSpec;
        /// <summary>
        /// ChangeCipherSpec plus Finished bytes, resent in full whenever the client sends
        /// ChangeCipherSpec again.
        /// </summary>
        private DataBuffer LastDtlsFinishedFlight;
        /// <summary>
        /// Set between sending a ChangeCipherSpec and the next outgoing message; it can carry over
        /// between calls to SendEncryptedData.
        /// </summary>
        private bool NextMessageDtlsFinished;

        private void ProcessDataDecrypted(DataBuffer buffer)
        {
            // raise OnReceive
            RaiseReceive(buffer);
        }

        /// <summary>
        /// The handler is copied to a local first, so a handler removed at the same time does not
        /// cause a null call.
        /// </summary>
        private void RaiseReceive(DataBuffer buffer)
        {
            var localOnReceive = OnReceive;
            if (localOnReceive != null)
            {
                localOnReceive(buffer);
            }
        }

        /// <summary>
        /// Any error the engine reports asynchronously moves the transport to Failed with
        /// DtlsInternalError, which also closes the engine.
        /// </summary>
        private void ProcessCoreDtlsError(Exception ex)
        {
            lock (_Lock)
            {
                Error = new Error(ErrorCode.DtlsInternalError, ex);
                State = TransportState.Failed;
            }
        }

        #endregion

        /// <summary>
        /// Each side's certificate entry is filled only when its certificate, parameters and
        /// fingerprint all exist. The fingerprint comes from the parameters, not from the
        /// certificate, and the certificate is Base64 encoded from its bytes.
        /// </summary>
        public void UpdateStats(TransportStats stats)
        {
            var localCertificate = _LocalCertificate;
            if (localCertificate != null)
            {
                var localParameters = LocalParameters;
                if (localParameters != null)
                {
                    var localFingerprint = localParameters.Fingerprint;
                    if (localFingerprint != null)
                    {
                        stats.LocalCertificate = new CertificateStats()
                        {
                            Id = localCertificate.Id,
                            Timestamp = DateTime.UtcNow,
                            Fingerprint = localFingerprint.Value,
                            FingerprintAlgorithm = localFingerprint.Algorithm,
                            CertificateBase64 = Base64.Encode(localCertificate.GetBytes())
                        };
                    }
                }
            }

            var remoteCertificate = RemoteCertificate;
            if (remoteCertificate != null)
            {
                var remoteParameters = RemoteParameters;
                if (remoteParameters != null)
                {
                    var remoteFingerprint = remoteParameters.Fingerprint;
                    if (remoteFingerprint != null)
                    {
                        stats.RemoteCertificate = new CertificateStats()
                        {
                            Id = remoteCertificate.Id,
                            Timestamp = DateTime.UtcNow,
                            Fingerprint = remoteFingerprint.Value,
                            FingerprintAlgorithm = remoteFingerprint.Algorithm,
                            CertificateBase64 = Base64.Encode(remoteCertificate.GetBytes())
                        };
                    }
                }
            }
        }
    }
}
