/*
 * Runs a peer connection by building, for each stream, a stack of transports and driving it from
 * description exchange to teardown. The stack is a gatherer, an ICE transport, optional DTLS and a
 * bundle transport, topped by an RTP listener and transport for audio and video, or by SCTP and a
 * reliable transport for data. Applying descriptions builds the stacks, starts gathering and then
 * ICE, and each layer's state handler starts the layer above. ProcessTopTransportConnected marks
 * the connection Connected once every active top transport is up. Dictionaries keyed by transport
 * id tie each layer back to its streams and core transports, guarded by ConnectionLock. Shutdown
 * runs the chain downward until VerifyGatherersDown sets the final state.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using VALMEBEX.IceLink;
using VALMEBEX.IceLink.Rtp;
using VALMEBEX.IceLink.Ice;
using VALMEBEX.IceLink.Dtls;
using VALMEBEX.IceLink.Sdp.Ice;
using Candidate = VALMEBEX.IceLink.Candidate;
using IceState = VALMEBEX.IceLink.Ice.TransportState;
using SrtpProtectionProfile = VALMEBEX.IceLink.Srtp.ProtectionProfile;
using DtlsState = VALMEBEX.IceLink.Dtls.TransportState;
using RtpState = VALMEBEX.IceLink.MediaTransportState;
using SctpState = VALMEBEX.IceLink.Sctp.TransportState;
using ReliableState = VALMEBEX.IceLink.Reliable.TransportState;
using SctpTransport = VALMEBEX.IceLink.Sctp.Transport;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// A WebRTC peer connection.
    /// </summary>
    [ComVisible(true)]
    public class Connection : ConnectionBase<Connection, Stream, AudioStream, VideoStream, DataStream, DataChannel>
    {
        #region State

        /// <summary>
        /// Gets the current connection stats.
        /// </summary>
        /// <returns>The current connection stats.</returns>
        public override Future<ConnectionStats> GetStats()
        {
            // Builds the stats synchronously and returns an already settled promise. Any exception
            // thrown while collecting is turned into a rejection rather than escaping to the
            // caller.
            Promise<ConnectionStats> promise = new Promise<ConnectionStats>();
            try
            {
                ConnectionStats stats = new ConnectionStats();
                // Identity, state and a UTC timestamp are taken from this connection at the moment
                // of the call.
                stats.Id = this.Id;
                stats.ExternalId = this.ExternalId;
                stats.State = this.State;
                stats.Timestamp = DateTime.UtcNow;

                List<MediaStreamStats> mediaStreamStats = new List<MediaStreamStats>();
                // Audio and video streams each add one entry to MediaStreams. Any other stream
                // type is cast to DataStream and written into the single DataStream slot, so with
                // several data streams only the last one's stats remain.
                foreach (Stream stream in this.Streams)
                {
                    if (stream.Type == StreamType.Audio)
                    {
                        mediaStreamStats.Add(((AudioStream)stream).GetStats());
                    }
                    else if (stream.Type == StreamType.Video)
                    {
                        mediaStreamStats.Add(((VideoStream)stream).GetStats());
                    }
                    else
                    {
                        stats.DataStream = ((DataStream)stream).GetStats();
                    }
                }
                // The array follows the order of Streams, with data streams left out.
                stats.MediaStreams = mediaStreamStats.ToArray();

                promise.Resolve(stats);
            }
            catch (Exception ex)
            {
                promise.Reject(ex);
            }
            return promise;
        }

        /// <summary>
        /// Key of a marker value stored on an ICE transport the first time it reaches Connected.
        /// ProcessIceTransportStateChange checks it to tell a first connection, which starts the
        /// upper layers, from a later one, which is handled as a reconnection.
        /// </summary>
        private const string IceTransportAlreadyConnectedTag = "fm.icelink.IceTransportAlreadyConnected";

        /// <summary>
        /// Starts at -1. BuildMediaStream copies this int into each new audio or video RTP
        /// transport, so a change made after the transports were built does not reach them.
        /// </summary>
        private int _TestRoundTripTime = -1;
        /// <summary>
        /// Test round-trip time for the inbound RTP packets through the jitter buffer.
        /// </summary>
        /// <remarks>
        /// This is a testing function meant for testing purposes only.
        /// </remarks>
        public int TestRoundTripTime
        {
            get { return _TestRoundTripTime; }
            set { _TestRoundTripTime = value; }
        }

        /// <summary>
        /// Intercepts inbound RTP packets and allows them to be discarded for certain
        /// tests and testing purposes.
        /// </summary>
        public Function1<DataBuffer, DataBuffer> TestReceivedRtpBuffer { get; set; }

        /// <summary>
        /// Intercepts outbound RTP packets and allows them to be discarded for certain
        /// tests and testing purposes.
        /// </summary>
        public Function1<DataBuffer, DataBuffer> TestSendingRtpBuffer { get; set; }

        /// <summary>
        /// Optional clock overrides copied into each RTP transport in BuildMediaStream, next to the
        /// test hooks. When unset, null is copied.
        /// </summary>
        internal Function0<long> GetInboundRtpTransportSystemTimestamp { get; set; }
        internal Function0<long> GetInboundRtcpTransportSystemTimestamp { get; set; }
        internal Function0<long> GetOutboundRtcpTransportSystemTimestamp { get; set; }

        /// <summary>
        /// Fixed at false, so the per-state debug line in ProcessIceTransportStateChange is never
        /// written.
        /// </summary>
        private readonly bool verboseDebugMessages = false;
        /// <summary>
        /// Scheduled item created in Initialize that calls LogRTT. SetState adds it to the
        /// scheduler on Connected and removes it on Closing or Failing.
        /// </summary>
        private ScheduledItem _LogRTT;
        /// <summary>
        /// Visits only non-bundled streams. The RTP core's ICE transport is logged as primary and
        /// any separate RTCP core's ICE transport as secondary.
        /// </summary>
        private void LogRTT(ScheduledItem item)
        {
            foreach (Stream stream in _Streams.Values)
            {
                if (!stream.Bundled)
                {
                    CoreTransport rtpTransport = stream.CoreTransportRtp;
                    if (rtpTransport != null)
                    {
                        this.LogIceTransportRtt(rtpTransport.IceTransport, stream.Type, true);
                    }
                    CoreTransport rtcpTransport = stream.CoreTransportRtcp;
                    if (rtcpTransport != null)
                    {
                        this.LogIceTransportRtt(rtcpTransport.IceTransport, stream.Type, false);
                    }
                }
            }
        }
        /// <summary>
        /// Logs nothing when the transport is null or its smoothed RTT is -1. The relay-server time
        /// is logged only after the main time, and only when it is not -1 itself. For example, an
        /// audio RTP transport with RTT 42 logs that the primary IceTransport for the Audio stream
        /// is 42 ms.
        /// </summary>
        private void LogIceTransportRtt(Ice.Transport iceTransport, StreamType type, bool primary)
        {
            if (iceTransport != null)
            {
                int smoothedRoundTripTime = iceTransport.SmoothedRoundTripTime;
                String id = iceTransport.Id;
                String primaryString = primary ? "primary" : "secondary";
                // Any type other than Application, Audio or Video is labelled Undefined.
                String typeString =
                    type == StreamType.Application
                    ? "Data"
                    : type == StreamType.Audio
                    ? "Audio"
                    : type == StreamType.Video
                    ? "Video"
                    : "Undefined";
                if (smoothedRoundTripTime != -1)
                {
                    // The arguments are passed as id, time, type, label, and the message text
                    // places them as {3}, {0}, {2}, {1}.
                    _log.Debug(String.Format("Round Trip Time on the {3} IceTransport {0} for {2} stream is {1} ms.", id, smoothedRoundTripTime.ToString(), typeString, primaryString));

                    int relayServerSmoothedRoundTripTime = iceTransport.SmoothedRelayServerRoundTripTime;
                    if (relayServerSmoothedRoundTripTime != -1)
                    {
                        _log.Debug(String.Format("Round Trip Time to the relay server on the {3} IceTransport {0} for {2} stream is {1} ms.", id, relayServerSmoothedRoundTripTime.ToString(), typeString, primaryString));
                    }
                }
            }
        }

        /// <summary>
        /// Asks each ICE transport still registered in _IceTransports to verify connectivity.
        /// Transports that were removed after a deliberate close are not visited.
        /// </summary>
        internal void VerifyConnectivity()
        {
            foreach (var iceTransport in _IceTransports.Values)
            {
                iceTransport.VerifyConnectivity();
            }
        }
        #endregion
        #region Ice

        /// <summary>
        /// Copied onto each stream in RegisterStreams and onto each new ICE transport in
        /// DoBuildCoreTransport, so a later change only affects streams and transports created
        /// after it.
        /// </summary>
        private IcePolicy _IcePolicy = IcePolicy.Required;
        /// <summary>
        /// The ICE policy to use.
        /// </summary>
        public IcePolicy IcePolicy
        {
            get { return _IcePolicy; }
            set { _IcePolicy = value; }
        }

        /// <summary>
        /// Read through IceTransportOptions whenever a new ICE transport is built, so each
        /// transport gets the value current at that moment.
        /// </summary>
        private int _KeepAliveInterval = 1000;
        /// <summary>
        /// Gets or sets the interval at which keep alive requests or responses are sent.
        /// </summary>
        public int KeepAliveInterval
        {
            get { return _KeepAliveInterval; }
            set { _KeepAliveInterval = value; }
        }

        /// <summary>
        /// The IP address to use in the SDP. This value overrides the IP address
        /// communicated by the socket layer. If omitted, the IP address from the
        /// socket layer is used.
        /// </summary>
        public String PublicIPAddress
        {
            get
            {
                // Reads through PublicIPAddresses: null or an empty array gives null, otherwise
                // the first entry. Further entries are ignored by this property.
                String[] value = this.PublicIPAddresses;
                if (value != null && value.Length > 0)
                {
                    return value[0];
                }
                return null;
            }
            set
            {
                // Setting null clears the list. Any other value replaces the whole list with a
                // one-element array, dropping addresses set before.
                if (value == null)
                {
                    this.PublicIPAddresses = null;
                }
                else
                {
                    this.PublicIPAddresses = new String[]{ value };
                }
            }
        }

        /// <summary>
        /// The list of IP addresses to use in the SDP. This value overrides the IP
        /// addresses communicated by the socket layer. If omitted, the IP addresses
        /// from the socket layer are used.
        /// </summary>
        public String[] PublicIPAddresses { get; set; }

        /// <summary>
        /// The IP address to use that SDP clients will ignore. This value overrides
        /// the IP address communicated by the socket layer. If omitted, the IP
        /// address from the socket layer is used.
        /// </summary>
        public String PrivateIPAddress
        {
            get
            {
                // Same first-entry view as PublicIPAddress, over PrivateIPAddresses.
                String[] value = this.PrivateIPAddresses;
                if (value != null && value.Length > 0)
                {
                    return value[0];
                }
                return null;
            }
            set
            {
                // Virtualize assigns the virtual adapter's address through this setter.
                if (value == null)
                {
                    this.PrivateIPAddresses = null;
                }
                else
                {
                    this.PrivateIPAddresses = new String[]{ value };
                }
            }
        }

        /// <summary>
        /// The list of IP addresses to use that SDP clients will ignore. This value
        /// overrides the IP addresses communicated by the socket layer. If omitted,
        /// the IP addresses from the socket layer are used.
        /// </summary>
        public String[] PrivateIPAddresses { get; set; }

        /// <summary>
        /// The list of port ranges to use for gathering ICE candidates. Each entry
        /// in the IcePortRange is a port range. Set this to null use any port.
        /// </summary>
        public IcePortRange IcePortRange { get; set; }

        /// <summary>
        /// List of address types to use during ICE gathering.
        /// </summary>
        public AddressType[] IceAddressTypes { get; set; }

        /// <summary>
        /// Gets or sets the TCP connect timeout for a single TCP socket operation.
        /// </summary>
        public int TcpConnectTimeout { get; set; }

        /// <summary>
        /// Gets or sets the maximum number of TURN Allocate transaction requests to perform during gathering.
        /// </summary>
        public int TurnAllocateRequestLimit { get; set; }

        /// <summary>
        /// Gets or sets the maximum number of STUN Binding transaction requests to perform during gathering.
        /// </summary>
        public int StunBindingRequestLimit { get; set; }

        /// <summary>
        /// Gets or sets the STUN request timeout.
        /// </summary>
        public int StunRequestTimeout { get; set; }

        /// <summary>
        /// Gets the ICE role of this peer during the current signalling state.
        /// </summary>
        public IceRole IceRole { get; private set; }

        /// <summary>
        /// Starts at New and changes only through the setter, which UpdateIceConnectionsState
        /// drives.
        /// </summary>
        private IceConnectionState _IceConnectionState = IceConnectionState.New;
        /// <summary>
        /// Gets the ICE connection state of this peer.
        /// </summary>
        public override IceConnectionState IceConnectionState
        {
            get
            {
                return _IceConnectionState;
            }
            protected set
            {
                // The event is raised only on an actual change, so recalculations that arrive at
                // the same state raise nothing.
                if (value != _IceConnectionState)
                {
                    _IceConnectionState = value;
                    RaiseIceConnectionStateChange(this);
                }
            }
        }

        /// <summary>
        /// Handles every ICE transport state change under ConnectionLock. It first recomputes the
        /// aggregate ICE state and then reacts to the transport's own state. New and Checking only
        /// affect the aggregate. Connected starts or resumes the upper layers. Disconnected only
        /// logs. Closed continues teardown or fails the connection, and Failed shuts the connection
        /// down with the transport's error.
        /// </summary>
        private void ProcessIceTransportStateChange(Ice.Transport transport)
        {
            lock (this.ConnectionLock)
            {
                if (this.verboseDebugMessages)
                {
                    _log.Debug(String.Format("Ice transport {0} state change to {1}", transport.Id, transport.State.ToString()));
                }

                // The state is read once and reused by every branch below.
                IceState state = transport.State;
                // Recomputed before reacting, so code called from the branches below already sees
                // the new aggregate IceConnectionState.
                this.UpdateIceConnectionsState();

                if (state == IceState.Connected)
                {
                    // On a first connection the marker is absent, so it is set and the upper
                    // layers are started. A later Connected on the same transport finds the
                    // marker, and only flushes the receivers of the streams on that transport.
                    if (transport.GetDynamicValue(IceTransportAlreadyConnectedTag) == null)
                    {
                        transport.SetDynamicValue(IceTransportAlreadyConnectedTag, new Object());

                        this.DoProcessIceTransportConnected(transport);
                    }
                    else
                    {
                        _log.Debug(String.Format("Connectivity is now available with peer for connection {0}.", this.Id));
                        this.DoProcessIceTransportReconnected(transport);
                    }
                }
                else if (state == IceState.Disconnected)
                {
                    // Disconnected does not tear anything down; the transport stays registered and
                    // a later Connected is treated as a reconnection.
                    this.DoProcessIceTransportDisconnected(transport);
                }
                else if (state == IceState.Closed)
                {
                    this.DoProcessIceTransportClosed(transport);
                }
                else if (state == IceState.Failed)
                {
                    // A failed ICE transport goes straight to non-graceful shutdown, reporting the
                    // transport's own error and id.
                    this.ShutdownOnFailure(transport.Error, TransportType.IceTransport, transport.Id);
                }
            }
        }

        /// <summary>
        /// Runs when a transport that had already connected connects again. Sets FlushBuffer on
        /// every receiver of each audio and video RTP transport that uses this ICE transport. Data
        /// streams are left alone, and an unmapped transport does nothing.
        /// </summary>
        private void DoProcessIceTransportReconnected(Ice.Transport transport)
        {
            List<Stream> streams = null;
            if (this._StreamsForIceTransport.TryGetValue(transport.Id, out streams))
            {
                foreach (var stream in streams)
                {
                    if (stream.Type == StreamType.Audio)
                    {
                        VALMEBEX.IceLink.Rtp.Transport<AudioFrame, AudioBuffer, AudioBufferCollection, AudioFormat, AudioFormatCollection> audioTransport = ((AudioStream)stream).RtpTransport;
                        if (audioTransport != null)
                        {
                            var receivers = audioTransport.Receivers;
                            if (receivers != null)
                            {
                                foreach (var receiver in receivers)
                                {
                                    receiver.FlushBuffer = true;
                                }
                            }
                        }
                    }
                    else if (stream.Type == StreamType.Video)
                    {
                        VALMEBEX.IceLink.Rtp.Transport<VideoFrame, VideoBuffer, VideoBufferCollection, VideoFormat, VideoFormatCollection> videoTransport = ((VideoStream)stream).RtpTransport;
                        if (videoTransport != null)
                        {
                            var receivers = videoTransport.Receivers;
                            if (receivers != null)
                            {
                                foreach (var receiver in receivers)
                                {
                                    receiver.FlushBuffer = true;
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Starts the layers above an ICE transport that has connected for the first time. With
        /// DTLS, it starts the DTLS transport, and ProcessDtlsTransportStateChange takes over from
        /// there. Without DTLS, each media stream on this transport has its RTP transport started
        /// directly, with SDES keys or with no encryption. A data stream causes a shutdown in that
        /// case. A DTLS start error is collected and turned into one ShutdownOnFailure at the end.
        /// </summary>
        private void DoProcessIceTransportConnected(Ice.Transport transport)
        {
            CoreTransport coreTransport = null;
            String error = null;
            TransportType errorTransportType = TransportType.Unset;
			ErrorCode errorCode = ErrorCode.ConnectionInternalError;

            Dtls.Transport dtlsTransport = null;
            // A missing mapping or a null core leaves dtlsTransport null, which selects the branch
            // without DTLS.
            if (this._CoreTransportForIceTransport.TryGetValue(transport.Id, out coreTransport))
            {
                dtlsTransport = coreTransport == null ? null : coreTransport.DtlsTransport;
            }

            if (dtlsTransport != null)
            {
                if (error == null)
                {
                    try
                    {
                        // Server-role DTLS transports were already started in InitialiseDtls
                        // before ICE began. This call is made for any DTLS transport once its ICE
                        // transport first connects.
                        dtlsTransport.Start();
                    }
                    catch (Exception ex)
                    {
                        errorCode = ErrorCode.ConnectionTransportStartError;
                        error = ex.Message;
                        errorTransportType = TransportType.DtlsTransport;
                    }
                }
            }
            else
            {
                List<Stream> streams = null;
                if (this._StreamsForIceTransport.TryGetValue(transport.Id, out streams))
                {
                    // Each stream mapped to this ICE transport is handled in turn. A shutdown
                    // returns at once, leaving later streams unstarted.
                    _log.Debug(String.Format("ICE transport {0} connected. Starting remaining transports on associated streams.", transport.Id));
                    foreach (Stream stream in streams)
                    {
                        if (stream.Type == StreamType.Audio || stream.Type == StreamType.Video)
                        {
                            CoreTransport rtcpCoreTransport = stream.CoreTransportRtcp;
                            CoreTransport rtpCoreTransport = stream.CoreTransportRtp;

                            // With separate RTP and RTCP ICE transports, RTP starts only once both
                            // are Connected or Disconnected, so whichever of the two connects
                            // second triggers the start. A stream with no RTCP core starts at
                            // once.
                            if (stream.CoreTransportRtcp == null ||
                                ((rtpCoreTransport.IceTransport.State == IceState.Connected ||
                                rtpCoreTransport.IceTransport.State == IceState.Disconnected) &&
                                (rtcpCoreTransport.IceTransport.State == IceState.Connected ||
                                rtcpCoreTransport.IceTransport.State == IceState.Disconnected)))
                            {
                                // SDES keys and salts stored on the stream from the exchanged
                                // descriptions.
                                DataBuffer localCryptoKey = stream.LocalCryptoKey;
                                DataBuffer remoteCryptoKey = stream.RemoteCryptoKey;
                                DataBuffer localCryptoSalt = stream.LocalCryptoSalt;
                                DataBuffer remoteCryptoSalt = stream.RemoteCryptoSalt;

                                // Any missing key or salt is accepted only when the stream's
                                // encryption mode is Null. In that case RTP starts with profile
                                // code 0 and no key material.
                                if (localCryptoKey == null ||
                                    remoteCryptoKey == null ||
                                    localCryptoSalt == null ||
                                    remoteCryptoSalt == null)
                                {
                                    if (stream.EncryptionMode == EncryptionMode.Null)
                                    {
                                        this.StartRtpTransport(stream, 0, null, null, null, null);
                                    }
                                    else
                                    {
                                        String missingAttributes = "";
                                        // Reports which side lacks material. For example, a local
                                        // key and salt that are present with a missing remote salt
                                        // reports remote. A missing local salt with a missing
                                        // remote key reports local and remote.
                                        if (((localCryptoKey == null || localCryptoSalt == null) &&
                                            (remoteCryptoKey == null || remoteCryptoSalt == null)))
                                        {
                                            missingAttributes = "local and remote";
                                        }
                                        else if (localCryptoKey == null || localCryptoSalt == null)
                                        {
                                            missingAttributes = "local";
                                        }
                                        else
                                        {
                                            missingAttributes = "remote";
                                        }
                                        Error e = new Error(ErrorCode.ConnectionMissingCryptoAttribute, new Exception(String.Format("SDES is in use for stream {0} of type {1}. But {2} attributes are missing", stream.Id, stream.Type.ToString(), missingAttributes)));
                                        this.ShutdownOnFailure(e, TransportType.SrtpTransport, String.Empty);
                                        // Returns at once, so no further streams on this transport
                                        // are started after the shutdown began.
                                        return;
                                    }
                                }
                                else
                                {
                                    EncryptionMode[] encryptionModes = stream.EncryptionModes;

                                    // The SRTP profile code comes from the first of the stream's
                                    // encryption modes. A null or empty list falls back to
                                    // EncryptionMode.Null.
                                    int srtpProtectionProfileCode = SrtpProtectionProfile.EncryptionModeToProtectionProfileCode((encryptionModes == null || encryptionModes.Length == 0) ? EncryptionMode.Null : encryptionModes[0]);
                                    this.StartRtpTransport(stream, srtpProtectionProfileCode, localCryptoKey, localCryptoSalt, remoteCryptoKey, remoteCryptoSalt);
                                }
                            }
                        }
                        else
                        {
                            // Only audio and video can run without DTLS here. A data stream is
                            // reported as a missing DTLS transport, and any other type as
                            // unsupported.
                            if (stream.Type == StreamType.Application)
                            {
                                Error e = new Error(ErrorCode.ConnectionMissingDtlsTransport, new Exception(String.Format("Data streams must use DTLS, but no DTLS transport has been prepared.", stream.Type.ToString())));
                                this.ShutdownOnFailure(e, TransportType.DtlsTransport, String.Empty);
                                return;
                            }
                            else
                            {
                                Error e = new Error(ErrorCode.ConnectionUnsupportedStreamType, new Exception(String.Format("Unsupported data stream type {0}.", stream.Type.ToString())));
                                this.ShutdownOnFailure(e, TransportType.DtlsTransport, String.Empty);
                                return;
                            }
                        }
                    }
                }
            }

            if (error != null)
            {
                Error connectionError = new Error(errorCode, new Exception(error));
                // A DTLS transport id is reported only when a transport type was recorded and a
                // DTLS transport exists. Otherwise an empty id is passed.
                this.ShutdownOnFailure(connectionError, errorTransportType, errorTransportType == TransportType.Unset || dtlsTransport == null ? String.Empty : dtlsTransport.Id);
            }
        }

        /// <summary>
        /// Called by StartStreamCore just before the ICE transport starts. Gives the DTLS transport
        /// the remote DTLS parameters of the first stream mapped to this ICE transport. Starts the
        /// DTLS transport at once only when its local role is Server; other roles are started by
        /// DoProcessIceTransportConnected when ICE connects. Without a DTLS transport nothing
        /// happens.
        /// </summary>
        private void InitialiseDtls(Ice.Transport transport)
        {
            CoreTransport coreTransport = null;
            String error = null;
            TransportType errorTransportType = TransportType.Unset;
			ErrorCode errorCode = ErrorCode.ConnectionInternalError;

            Dtls.Transport dtlsTransport = null;
            if (this._CoreTransportForIceTransport.TryGetValue(transport.Id, out coreTransport))
            {
                dtlsTransport = coreTransport == null ? null : coreTransport.DtlsTransport;
            }

            if (dtlsTransport != null)
            {
                List<Stream> streams = null;

                DtlsParameters dtlsParameters = null;
                // Having no mapped streams, or an empty list, is an error. Otherwise the first
                // stream's remote parameters are used for the whole transport.
                if (!this._StreamsForIceTransport.TryGetValue(transport.Id, out streams) ||
                    streams.Count < 1)
                {
                    error = String.Format("Core transport {0} cannot start because there are no streams associated with core transport.", coreTransport.Id);
                }
                else
                {
                    // Streams sharing an ICE transport are expected to carry the same remote DTLS
                    // parameters, so only the first is read.
                    dtlsParameters = streams[0].RemoteDtlsParameters;
                    if (dtlsParameters == null)
                    {
                        error = String.Format("Remote DTLS parameters are not set for connection {0}. Connection will shut down.", this.Id);
                        errorTransportType = TransportType.DtlsTransport;
                    }
                }

                if (error == null)
                {
                    try
                    {
                        // The remote parameters are assigned whatever the local role is.
                        dtlsTransport.RemoteParameters = dtlsParameters;

						if (dtlsTransport.LocalParameters.Role == DtlsRole.Server) {
							dtlsTransport.Start();
						}
                    }
                    catch (Exception ex)
                    {
                        errorCode = ErrorCode.ConnectionTransportStartError;
                        error = ex.Message;
                        errorTransportType = TransportType.DtlsTransport;
                    }
                }
            }

            if (error != null)
            {
                Error connectionError = new Error(errorCode, new Exception(error));
                this.ShutdownOnFailure(connectionError, errorTransportType, errorTransportType == TransportType.Unset || dtlsTransport == null ? String.Empty : dtlsTransport.Id);
            }
        }

        /// <summary>
        /// Only logs, and stays silent once the connection is terminating. A following Connected on
        /// this transport is handled as a reconnection.
        /// </summary>
        private void DoProcessIceTransportDisconnected(Ice.Transport transport)
        {
            if (!this.IsTerminatingOrTerminated)
            {
                _log.Debug(String.Format("Connectivity currently not available with peer for connection {0}.", this.Id));
            }
        }

        /// <summary>
        /// A close counts as a failure unless the connection is already terminating or the
        /// transport was flagged by DisableCoreTransport. A flagged transport is also removed from
        /// _IceTransports, so it stops counting in the aggregate ICE state. In both non-failure
        /// cases the graceful down path runs.
        /// </summary>
        private void DoProcessIceTransportClosed(Ice.Transport transport)
        {
            if (!this.IsTerminatingOrTerminated && !transport.ClosingShouldNotTriggerGlobalNonGracefulShutdown)
            {
                String error = "IceTransport shut down unexpectedly. Connection will shut down.";
                Error connectionError = new Error(ErrorCode.ConnectionTransportClosed, new Exception(error));
                this.ShutdownOnFailure(connectionError, TransportType.IceTransport, transport.Id);
            }
            else
            {
                if (transport.ClosingShouldNotTriggerGlobalNonGracefulShutdown)
                {
                    this._IceTransports.Remove(transport.Id);
                }
                this.ProcessIceTransportDown(transport);
            }
        }

        /// <summary>
        /// Last ICE step of teardown. Detaches this class's handlers and drops the stream and core
        /// mappings for this ICE transport. Then removes the core from its gatherer's list and asks
        /// StopGatherer to stop the gatherer, which happens only when no other core still uses it.
        /// </summary>
        private void ProcessIceTransportDown(Ice.Transport transport)
        {
            _log.Debug(String.Format("IceTransport {0} shut down gracefully.", transport.Id));

            // Handlers are removed first, so later events from this transport no longer reach this
            // class.
            transport.OnStateChange -= this.ProcessIceTransportStateChange;
            transport.OnActiveCandidatePairChange -= this.ProcessActiveCandidatePairChange;
            try
            {
                this._StreamsForIceTransport.Remove(transport.Id);
                CoreTransport coreTransport = null;
                if (this._CoreTransportForIceTransport.TryGetValue(transport.Id, out coreTransport))
                {
                    this._CoreTransportForIceTransport.Remove(transport.Id);

                    if (coreTransport != null)
                    {
                        Ice.Gatherer gatherer = coreTransport.Gatherer;
                        // The core leaves the gatherer's list before StopGatherer looks at it;
                        // otherwise the gatherer would still count as in use.
                        this.RemoveFromDictionaryList(this._CoreTransportsForGatherer, gatherer.Id, coreTransport);
                        this.StopGatherer(gatherer);
                    }
                }
                else
                {
                    // A missing core mapping is treated as a broken internal structure and fails
                    // the connection.
                    this.ShutdownOnFailure(new Error(ErrorCode.ConnectionInvalidArchitecture, new Exception("No Gatherer transport found for Core Transport while shutting down. Will attempt to close all remaining inner transports.")), TransportType.IceTransport, transport.Id);
                }
            }
            catch (Exception ex)
            {
                String message = String.Format("No Gatherer transport found for Core Transport while shutting down. Will attempt to close all remaining inner transports.");
                _log.Debug(message, ex);
                this.ShutdownOnFailure(new Error(ErrorCode.ConnectionInvalidArchitecture, ex), TransportType.IceTransport, transport.Id);
            }
        }
        #endregion

        /// <summary>
        /// Gets the IceTransportOptions for clients with the motive to limit construction of their own.
        /// </summary>
        /// <value>
        /// The IceTransportOptions populated from Connection's delcared IceTransportOptions and standard options for all types of IceTransports.
        /// </value>
        private Ice.TransportOptions IceTransportOptions
        {
            get
            {
                // Builds a new options object on each read, with keep-alive for all candidates and
                // the current DeadStreamTimeout and KeepAliveInterval.
                Ice.TransportOptions options = new Ice.TransportOptions(KeepAlivePolicy.All, this.DeadStreamTimeout, this.KeepAliveInterval);
                return options;
            }
        }
        /// <summary>
        /// Updates the ICE connection's state.
        /// </summary>
        /// <remarks>
        /// Determining the connection state is based off the most critical issues.
        /// Here is the following order of most critical to least critical:
        /// Failed, Disconnected, Checking, New, Connected, Closed
        /// </remarks>
        private void UpdateIceConnectionsState()
        {
            // Folds all ICE transport states into one. newState, connectedState and closedState
            // start true and are cleared by any transport that rules them out, while checking,
            // disconnected and failed record presence. The result is chosen in the order New,
            // Connected, Closed, Failed, Checking, Disconnected. One Connected and one Checking
            // transport give Checking, and one Connected and one Closed give Connected. With no
            // transports every flag stays true and the result is New.
            Boolean newState = true;
            Boolean connectedState = true;
            Boolean closedState = true;

            Boolean checking = false;
            Boolean disconnected = false;
            Boolean failed = false;

            // Iterate over each of the Ice Transports and continue to update our state
            // based off most critical issue.
            foreach (var iceTransport in this._IceTransports.Values)
            {
                // A New transport rules out Connected and Closed but keeps newState, so a set of
                // only New transports stays New.
                if (iceTransport.State == IceState.New)
                {
                    connectedState = false;
                    closedState = false;
                }
                else if (iceTransport.State == IceState.Checking)
                {
                    connectedState = false;
                    closedState = false;
                    newState = false;
                    checking = true;
                }
                else if (iceTransport.State == IceState.Connected)
                {
                    newState = false;
                    closedState = false;
                }
                else if (iceTransport.State == IceState.Disconnected)
                {
                    newState = false;
                    closedState = false;
                    connectedState = false;
                    disconnected = true;
                }
                else if (iceTransport.State == IceState.Failed)
                {
                    newState = false;
                    connectedState = false;
                    closedState = false;
                    failed = true;
                }
                else if (iceTransport.State == IceState.Closed)
                {
                    // Closed rules out only New, so Closed transports mixed with Connected ones
                    // still yield Connected, and a set of only Closed transports yields Closed.
                    newState = false;
                }
            }

            // Update the ICE connection state as necessary
            if (newState)
            {
                this.IceConnectionState = IceConnectionState.New;
            }
            else if (connectedState)
            {
                this.IceConnectionState = IceConnectionState.Connected;
            }
            else if (closedState)
            {
                this.IceConnectionState = IceConnectionState.Closed;
            }
            else if (failed)
            {
                // Reached only when none of the first three flags survived. For example, one
                // Failed and one Checking transport give Failed, because Failed is tested before
                // Checking.
                this.IceConnectionState = IceConnectionState.Failed;
            }
            else if (checking)
            {
                this.IceConnectionState = IceConnectionState.Checking;
            }
            else if (disconnected)
            {
                // If no flag matches, for instance only New and Connected transports, the previous
                // state is kept.
                this.IceConnectionState = IceConnectionState.Disconnected;
            }
        }

        #region Dtls

        /// <summary>
        /// Passed, together with the other version bounds, to every DTLS transport built in
        /// DoBuildCoreTransport. A later change does not affect transports already built.
        /// </summary>
        private DtlsProtocolVersion _DtlsServerMinVersion = DtlsProtocolVersion.Dtls10;
        /// <summary>
        /// Gets or sets the minimum DTLS protocol version that the server supports.
        /// </summary>
        public DtlsProtocolVersion DtlsServerMinVersion
        {
            get { return _DtlsServerMinVersion; }
            set { _DtlsServerMinVersion = value; }
        }

		private DtlsProtocolVersion _DtlsServerMaxVersion = DtlsProtocolVersion.Dtls12;
        /// <summary>
        /// Gets or sets the maximum DTLS protocol version that the server supports.
        /// </summary>
        public DtlsProtocolVersion DtlsServerMaxVersion
        {
            get { return _DtlsServerMaxVersion; }
            set { _DtlsServerMaxVersion = value; }
        }

        private DtlsProtocolVersion _DtlsClientVersion = DtlsProtocolVersion.Dtls12;
        /// <summary>
        /// Gets or sets the DTLS protocol version that the client supports.
        /// </summary>
        public DtlsProtocolVersion DtlsClientVersion
        {
            get { return _DtlsClientVersion; }
            set { _DtlsClientVersion = value; }
        }

        /// <summary>
        /// Auto by default. It is passed to each new DTLS transport and placed in each stream's
        /// LocalDtlsParameters in DoBuildStreamTransports.
        /// </summary>
        private DtlsRole _PreferredDtlsRole = DtlsRole.Auto;
        /// <summary>
        /// Gets or sets the preferred DTLS role.
        /// </summary>
        public DtlsRole PreferredDtlsRole
        {
            get { return _PreferredDtlsRole; }
            set { _PreferredDtlsRole = value; }
        }

        /// <summary>
        /// Runs after each processed description. For every stream that does not use DTLS, detaches
        /// the DTLS transports from its RTP and RTCP cores and collects them. It then unmaps,
        /// flags, unsubscribes and stops each collected transport, so its closing does not fail the
        /// connection.
        /// </summary>
        private void VerifyDtlsStillNeeded()
        {
            lock (this.ConnectionLock)
            {
                var transportsToDestroy = new List<VALMEBEX.IceLink.Dtls.Transport>();
                foreach (Stream stream in this.Streams)
                {
                    if (!stream.UseDtls)
                    {
                        _log.Debug(String.Format("DTLS encryption is not supported for {0} stream {1}. DTLS transport will be disabled.", stream.Type == StreamType.Audio ? "audio" : stream.Type == StreamType.Video ? "video" : "data", stream.Id));

                        CoreTransport rtpTransport = stream.CoreTransportRtp;
                        CoreTransport rtcpTransport = stream.CoreTransportRtcp;

                        if (rtpTransport != null)
                        {
                            VALMEBEX.IceLink.Dtls.Transport dtlsTransport = rtpTransport.DtlsTransport;
                            if (dtlsTransport != null)
                            {
                                transportsToDestroy.Add(dtlsTransport);
                            }
                            // The core is detached from DTLS whether or not it had a DTLS
                            // transport.
                            rtpTransport.RemoveDtlsTransport();
                        }
                        if (rtcpTransport != null)
                        {
                            VALMEBEX.IceLink.Dtls.Transport dtlsTransport = rtcpTransport.DtlsTransport;
                            if (dtlsTransport != null)
                            {
                                transportsToDestroy.Add(dtlsTransport);
                            }
                            rtcpTransport.RemoveDtlsTransport();
                        }
                    }
                }

                // Stopping happens only after every core was detached. The transport is unmapped,
                // flagged and unsubscribed before Stop, so none of this class's handlers react to
                // its closing.
                foreach (VALMEBEX.IceLink.Dtls.Transport dtlsTransport in transportsToDestroy)
                {
                    this._StreamsForDtlsTransport.Remove(dtlsTransport.Id);

                    dtlsTransport.ClosingShouldNotTriggerGlobalNonGracefulShutdown = true;
                    dtlsTransport.OnStateChange -= this.ProcessDtlsTransportStateChange;
                    dtlsTransport.DisableInnerTransport();
                    dtlsTransport.Stop();
                }
            }
        }

        /// <summary>
        /// Default cipher suites in this order: ECDHE with ECDSA, then ECDHE with RSA, then RSA key
        /// exchange. The array is handed as it is to each DTLS transport built, so replacing it
        /// only affects later transports.
        /// </summary>
        private DtlsCipherSuite[] _CipherSuites = new DtlsCipherSuite[] {
            DtlsCipherSuite.EcdheEcdsaAes128Sha,
            DtlsCipherSuite.EcdheEcdsaAes128GcmSha256,
            DtlsCipherSuite.EcdheEcdsaAes128CbcSha256,

            DtlsCipherSuite.EcdheRsaAes128Sha,
            DtlsCipherSuite.EcdheRsaAes128GcmSha256,
            DtlsCipherSuite.EcdheRsaAes128CbcSha256,

            DtlsCipherSuite.RsaAes128Sha,
            DtlsCipherSuite.RsaAes128GcmSha256,
            DtlsCipherSuite.RsaAes128CbcSha256
        };
        /// <summary>
        /// Cipher suites to use in the cipher suite negotiation process.
        /// </summary>
        public DtlsCipherSuite[] DtlsCipherSuites
        {
            get { return _CipherSuites; }
            set { _CipherSuites = value; }
        }

        /// <summary>
        /// The default certificate to use during DTLS negotiation, if the value is
        /// not set on the connection.
        /// </summary>
        /// <remarks>
        /// If this property isn't assigned either, a new certificate will be
        /// auto-generated. To override the corresponding instance property,
        /// simply assign the appropriate value to it.
        /// </remarks>
        public static DtlsCertificate DefaultLocalDtlsCertificate
        {
            get
            {
                // Reads the static list once into a local. Returns null when it is null or empty,
                // and its first element otherwise.
                DtlsCertificate[] defaultLocalDtlsCertificates = DefaultLocalDtlsCertificates;
                return
                (defaultLocalDtlsCertificates == null || defaultLocalDtlsCertificates.Length == 0) ? null : DefaultLocalDtlsCertificates[0];
            }
            set
            {
                if (value == null)
                {
                    DefaultLocalDtlsCertificates = null;
                }
                else
                {
                    DefaultLocalDtlsCertificates = new DtlsCertificate[] { value };
                }
            }
        }

        /// <summary>
        /// The list of default certificates to use during DTLS negotiation, if the
        /// value is not set on the connection.
        /// </summary>
        /// <remarks>
        /// If this property isn't assigned either, a new certificate will be
        /// auto-generated. To override the corresponding instance property,
        /// simply assign the appropriate value to it.
        /// </remarks>
        public static DtlsCertificate[] DefaultLocalDtlsCertificates
        {
            // Copied into an instance only in Initialize, so a change affects only connections
            // constructed afterwards.
            get;
            set;
        }

        /// <summary>
        /// The certificate to use during DTLS negotiation. This value will
        /// override the default, if set.
        /// </summary>
        /// <remarks>
        /// If neither is assigned, a new certificate will be generated.
        /// </remarks>
        public DtlsCertificate LocalDtlsCertificate
        {
            get
            {
                // LocalDtlsCertificates generates a certificate when none is set, so this returns
                // that certificate's first entry, or null for an empty list.
                DtlsCertificate[] certificates = this.LocalDtlsCertificates;
                if (certificates.Length == 0)
                {
                    return null;
                }
                return certificates[0];
            }
            set
            {
                if (value == null)
                {
                    this.LocalDtlsCertificates = null;
                }
                else
                {
                    this.LocalDtlsCertificates = new DtlsCertificate[] { value };
                }
            }
        }

        /// <summary>
        /// The list of certificates to use during DTLS negotiation. This list of
        /// values will override the default, if set.
        /// </summary>
        /// <remarks>
        /// If neither is assigned, a new list of certificates will be generated.
        /// </remarks>
        public DtlsCertificate[] LocalDtlsCertificates
        {
            get
            {
                // Generation and the expiry check both run under _DtlsCertificatesLock, so
                // concurrent readers share one generated array. With no certificates set, one
                // certificate is generated and the time it took is logged. Then, on every read,
                // each certificate that is expiring and allows regeneration is regenerated in
                // place.
                lock (this._DtlsCertificatesLock)
                {
                    if (this._LocalDtlsCertificates == null)
                    {
                        if (_log.IsInfoEnabled)
                        {
                            _log.Info(String.Format("Generating {0} certificate for connection {1}...",
                                DtlsCertificate.DefaultKeyType.ToString().ToUpper(),
                                this.Id));
                        }

                        long startedGeneratingCertificates = ManagedStopwatch.GetTimestamp();

                        this._LocalDtlsCertificates = new DtlsCertificate[] { DtlsCertificate.GenerateCertificate() };

                        if (_log.IsInfoEnabled)
                        {
                            // Stopwatch tick difference divided by ticks per millisecond; a
                            // difference of three times TicksPerMillisecond logs 3ms.
                            long generateCertificatesMS =
                                (ManagedStopwatch.GetTimestamp() - startedGeneratingCertificates) /
                                Constants.TicksPerMillisecond;

                            _log.Info(String.Format("{0} certificate generated in {1}ms for connection {2}.",
                                DtlsCertificate.DefaultKeyType.ToString().ToUpper(),
                                generateCertificatesMS.ToString(),
                                this.Id));
                        }
                    }

                    for (int i = 0; i < this._LocalDtlsCertificates.Length; i++)
                    {
                        if (this._LocalDtlsCertificates[i].IsExpiring &&
                            this._LocalDtlsCertificates[i].AutoRegenerate)
                        {
                            _log.Info(String.Format("Regenerating certificate for connection {0}.", this.Id));

                            this._LocalDtlsCertificates[i].Regenerate();
                        }
                    }

                    return this._LocalDtlsCertificates;
                }
            }
            set
            {
                // Setting null makes the next read generate a fresh certificate.
                lock (this._DtlsCertificatesLock)
                {
                    this._LocalDtlsCertificates = value;
                }
            }
        }

        /// <summary>
        /// Cached fingerprints of the local certificates, filled on the first read of
        /// LocalDtlsFingerprints.
        /// </summary>
        private DtlsFingerprint[] _LocalDtlsFingerprints;
        private readonly Object _LocalDtlsFingerprintLock = new Object();
        internal DtlsFingerprint[] LocalDtlsFingerprints
        {
            get
            {
                // Computed once, with SHA-256, one per certificate in certificate order, then
                // served from the cache on later reads. With no certificates the cache stays null
                // and the next read tries again.
                lock (this._LocalDtlsFingerprintLock)
                {
                    if (this._LocalDtlsFingerprints == null)
                    {
                        DtlsCertificate[] certificates = this.LocalDtlsCertificates;
                        String algo = Fingerprint.Sha256Algorithm;
                        if (certificates != null && certificates.Length > 0)
                        {
                            this._LocalDtlsFingerprints = new DtlsFingerprint[certificates.Length];
                            for (int i = 0; i < certificates.Length; i++)
                            {
                                DtlsCertificate certificate = certificates[i];
                                this._LocalDtlsFingerprints[i] = certificate.CalculateFingerprint(algo);
                            }
                        }
                    }

                    return this._LocalDtlsFingerprints;
                }
            }
        }


        /// <summary>
        /// Drives everything above DTLS. On Connected, data streams start their SCTP transport and
        /// media streams start RTP with DTLS-SRTP keys. On Failed or Closed while the connection
        /// runs, the handler picks one of three paths. It only logs for a transport marked to keep
        /// the connection alive, continues teardown for a transport closed on purpose, and
        /// otherwise fails the connection. During Closing or Failing it continues teardown. After
        /// the connection has ended it only unsubscribes.
        /// </summary>
        private void ProcessDtlsTransportStateChange(Dtls.Transport transport)
        {
            lock (this.ConnectionLock)
            {
                DtlsState state = transport.State;
                if (state == DtlsState.Connected)
                {
                    // Connected is ignored once the connection is terminating.
                    if (!this.IsTerminatingOrTerminated)
                    {
                        List<Stream> streams = null;
                        if (this._StreamsForDtlsTransport.TryGetValue(transport.Id, out streams))
                        {
                            _log.Debug(String.Format("DTLS transport {0} connected. Starting remaining transports on associated streams.", transport.Id));
                            foreach (Stream stream in streams)
                            {
                                if (stream.Type == StreamType.Application)
                                {
                                    // A data stream without an SCTP transport is an architecture
                                    // error and fails the connection.
                                    SctpTransport sctpTransport = ((DataStream)stream).SctpTransport;
                                    if (sctpTransport == null)
                                    {
                                        Error error = new Error(ErrorCode.ConnectionInvalidArchitecture, new Exception("Data stream does not have SCTP transport assigned."));
                                        this.ShutdownOnFailure(error, TransportType.DtlsTransport, transport.Id);
                                    }
                                    else
                                    {
                                        sctpTransport.Start();
                                    }
                                }
                                else if (stream.Type == StreamType.Audio || stream.Type == StreamType.Video)
                                {
                                    CoreTransport rtcpCoreTransport = stream.CoreTransportRtcp;
                                    CoreTransport rtpCoreTransport = stream.CoreTransportRtp;

                                    VALMEBEX.IceLink.Dtls.Transport rtpDtlsTransport = rtpCoreTransport == null ? null : rtpCoreTransport.DtlsTransport;
                                    VALMEBEX.IceLink.Dtls.Transport rtcpDtlsTransport = rtcpCoreTransport == null ? null : rtcpCoreTransport.DtlsTransport;

                                    // Media waits until every DTLS transport of the stream is
                                    // Connected. With a separate RTCP core both must be, so the
                                    // second one to connect starts RTP; a stream without an RTCP
                                    // core starts at once.
                                    if (stream.CoreTransportRtcp == null ||
                                        (rtpDtlsTransport != null &&
                                        rtpDtlsTransport.State == DtlsState.Connected &&
                                        rtcpDtlsTransport != null &&
                                        rtcpDtlsTransport.State == DtlsState.Connected))
                                    {
                                        // Keys and salts come from the RTP side's DTLS transport
                                        // even when a separate RTCP DTLS transport exists. A
                                        // selected profile of 0 means no SRTP profile was agreed,
                                        // and the connection fails.
                                        int selectedSrtpProtectionProfile = rtpDtlsTransport.SelectedSrtpProtectionProfile;
                                        if (selectedSrtpProtectionProfile == 0)
                                        {
                                            Error error = new Error(ErrorCode.ConnectionUnsupportedProtectionProfile, new Exception(String.Format("DTLS-SRTP negotiation failed for {0} stream.", stream.Type.ToString())));
                                            this.ShutdownOnFailure(error, TransportType.DtlsTransport, transport.Id);
                                        }
                                        else
                                        {
                                            DataBuffer localCryptoKey = rtpDtlsTransport.LocalKey;
                                            DataBuffer remoteCryptoKey = rtpDtlsTransport.RemoteKey;
                                            DataBuffer localCryptoSalt = rtpDtlsTransport.LocalSalt;
                                            DataBuffer remoteCryptoSalt = rtpDtlsTransport.RemoteSalt;

                                            this.StartRtpTransport(stream, selectedSrtpProtectionProfile, localCryptoKey, localCryptoSalt, remoteCryptoKey, remoteCryptoSalt);
                                        }
                                    }
                                }
                                else
                                {
                                    Error error = new Error(ErrorCode.ConnectionUnsupportedStreamType, new Exception(String.Format("Unsupported data stream type {0}.", stream.Type.ToString())));
                                    this.ShutdownOnFailure(error, TransportType.DtlsTransport, transport.Id);
                                }
                            }
                        }
                    }
                }
                else if (state == DtlsState.Failed || state == DtlsState.Closed)
                {
                    if (!this.IsTerminatingOrTerminated)
                    {
                        // A transport marked this way closes without ending the connection. Its
                        // streams are logged as continuing with encryption in the SRTP layer, and
                        // nothing else happens.
                        if (transport.ConnectionShouldStayAliveWhenClosed)
                        {
                            List<Stream> streams = null;
                            if (this._StreamsForDtlsTransport.TryGetValue(transport.Id, out streams))
                            {
                                foreach (var stream in streams)
                                {
                                    _log.Debug(String.Format("DTLS transport {0} shut down expectedly. Encryption and Decryption on stream type {1} with id {2} will happen in SRTP transport.", transport.Id, stream.Type.ToString(), stream.Id));
                                }
                            }
                        }
                        else
                        {
                            // Set by DisableCoreTransport and VerifyDtlsStillNeeded. The transport
                            // is forgotten and the ICE transport beneath it is stopped, continuing
                            // the chain downward.
                            if (transport.ClosingShouldNotTriggerGlobalNonGracefulShutdown)
                            {
                                _log.Debug(String.Format("DTLS transport {0} shut down expectedly. Proceeding with Ice Transport shutdown.", transport.Id));
                                this._DtlsTransports.Remove(transport.Id);
                                this.ProcessDtlsTransportDown(transport);
                            }
                            else
                            {
                                Error error = null;
                                if (state == DtlsState.Failed)
                                {
                                    error = transport.Error;
                                    // A Failed transport reports its own error; a plain Closed one
                                    // is reported as an unexpected shutdown.
                                    _log.Error(String.Format("{0}. Connection {1} will shut down.", error.GetDescription(), this.Id));
                                }
                                else
                                {
                                    String message = "DTLS transport shut down unexpectedly. Connection will shut down.";
                                    error = new Error(ErrorCode.ConnectionTransportClosed, new Exception(message));
                                }
                                this.ShutdownOnFailure(error, TransportType.DtlsTransport, transport.Id);
                            }
                            return;
                        }
                    }
                    else if (this.State == ConnectionState.Closing || this.State == ConnectionState.Failing)
                    {
                        // During Closing or Failing, either terminal state moves teardown down to
                        // ICE.
                        if (state == DtlsState.Closed || state == DtlsState.Failed)
                        {
                            this.ProcessDtlsTransportDown(transport);
                        }
                    }
                    else if (this.State == ConnectionState.Closed || this.State == ConnectionState.Failed)
                    {
                        // The connection has already ended, so the transport is only unsubscribed.
                        _log.Debug(String.Format("DTLS transport reports being in {1} state, but connection {0} is already closed.", this.Id, state.ToString()));
                        transport.OnStateChange -= this.ProcessDtlsTransportStateChange;
                    }
                }
            }
        }

        /// <summary>
        /// Wires and starts one audio or video RTP transport. Both protection parameter sets share
        /// one profile code: the local set uses the local key and salt, the remote set the remote
        /// ones. Handlers are removed before being added, so repeated calls do not subscribe twice.
        /// The same parameters go to the transport and to the stream. Data streams fall through and
        /// nothing happens, while a media stream without an RTP transport throws.
        /// </summary>
        private void StartRtpTransport(Stream stream, int protectionProfileCode, DataBuffer localKey, DataBuffer localSalt, DataBuffer remoteKey, DataBuffer remoteSalt)
        {
            IceLink.Srtp.ProtectionParameters localProtectionParameters = new IceLink.Srtp.ProtectionParameters(protectionProfileCode,
                localKey,
                localSalt);
            IceLink.Srtp.ProtectionParameters remoteProtectionParameters = new IceLink.Srtp.ProtectionParameters(protectionProfileCode,
                remoteKey,
                remoteSalt);

            if (stream.Type == StreamType.Video)
            {
                VideoStream videoStream = (VideoStream)stream;
                VALMEBEX.IceLink.Rtp.Transport<VideoFrame, VideoBuffer, VideoBufferCollection, VideoFormat, VideoFormatCollection> videoRtpTransport = videoStream.RtpTransport;
                if (videoRtpTransport != null)
                {
                    // The connection id, stream id and type are stamped on the transport on each
                    // start.
                    videoRtpTransport.ConnectionId = this.Id;
                    videoRtpTransport.StreamId = stream.Id;
                    videoRtpTransport.MediaStreamType = stream.Type;

                    videoRtpTransport.OnReceiveFrame -= videoStream.ReceiveFrame;
                    videoRtpTransport.OnReceiveControlFrames -= videoStream.ReceiveControlFrames;

                    videoRtpTransport.OnReceiveFrame += videoStream.ReceiveFrame;
                    videoRtpTransport.OnReceiveControlFrames += videoStream.ReceiveControlFrames;
                    videoRtpTransport.MaxInputBitrate = videoStream.MaxOutputBitrate;
                    videoRtpTransport.SetParameters(videoStream.RtpParameters);
                    videoRtpTransport.SetProtectionParameters(localProtectionParameters, remoteProtectionParameters);
                    videoStream.SetProtectionParameters(localProtectionParameters, remoteProtectionParameters);
                    // The listener is started before the transport itself.
                    videoRtpTransport.Listener.Start();
                    videoRtpTransport.Start();
                }
                else
                {
                    throw new Exception(String.Format("Could not start RTP transport for stream  {0} of type Video - no RTP Transport assigned.", stream.Id));
                }
            }
            else if (stream.Type == StreamType.Audio)
            {
                AudioStream audioStream = (AudioStream)stream;
                VALMEBEX.IceLink.Rtp.Transport<AudioFrame, AudioBuffer, AudioBufferCollection, AudioFormat, AudioFormatCollection> audioRtpTransport = audioStream.RtpTransport;
                if (audioRtpTransport != null)
                {
                    audioRtpTransport.ConnectionId = this.Id;
                    audioRtpTransport.StreamId = stream.Id;
                    audioRtpTransport.MediaStreamType = stream.Type;

                    audioRtpTransport.OnReceiveFrame -= audioStream.ReceiveFrame;
                    audioRtpTransport.OnReceiveControlFrames -= audioStream.ReceiveControlFrames;

                    audioRtpTransport.OnReceiveFrame += audioStream.ReceiveFrame;
                    audioRtpTransport.OnReceiveControlFrames += audioStream.ReceiveControlFrames;
                    audioRtpTransport.MaxInputBitrate = audioStream.MaxOutputBitrate;
                    audioRtpTransport.SetParameters(audioStream.RtpParameters);
                    audioRtpTransport.SetProtectionParameters(localProtectionParameters, remoteProtectionParameters);
                    audioStream.SetProtectionParameters(localProtectionParameters, remoteProtectionParameters);
                    audioRtpTransport.Listener.Start();
                    audioRtpTransport.Start();
                }
                else
                {
                    throw new Exception(String.Format("Could not start RTP transport for stream  {0} of type Audio - no RTP Transport assigned.", stream.Id));
                }
            }
        }

        /// <summary>
        /// Middle step of teardown. Unsubscribes the DTLS transport, drops its stream and core
        /// mappings, then stops the ICE transport beneath it. The ICE Closed state then continues
        /// through DoProcessIceTransportClosed.
        /// </summary>
        private void ProcessDtlsTransportDown(Dtls.Transport transport)
        {
            transport.OnStateChange -= this.ProcessDtlsTransportStateChange;
            this._StreamsForDtlsTransport.Remove(transport.Id);
            try
            {
                Ice.Transport iceTransport = null;
                CoreTransport coreTransport = null;
                if (this._CoreTransportForDtlsTransport.TryGetValue(transport.Id, out coreTransport))
                {
                    this._CoreTransportForDtlsTransport.Remove(transport.Id);
                    if (coreTransport != null)
                    {
                        iceTransport = coreTransport.IceTransport;
                    }
                }
                if (iceTransport != null)
                {
                    _log.Debug(String.Format("Shutting down Ice Transport {0} for connection {1}.", iceTransport.Id, this.Id));
                    iceTransport.Stop();
                }
            }
            catch (Exception ex)
            {
                String message = String.Format("No Ice transport found for a core transport while shutting down. Will attempt to close all remaining inner transports.");
                _log.Debug(message, ex);
                this.ShutdownOnFailure(new Error(ErrorCode.ConnectionInvalidArchitecture, ex), TransportType.DtlsTransport, transport.Id);
            }
        }
        #endregion

        #region MediaTransport
        /// <summary>
        /// Event adapter that discards the bool result of DoProcessMediaTransportStateChange.
        /// </summary>
        private void ProcessMediaTransportStateChange(IMediaTransport transport)
        {
            this.DoProcessMediaTransportStateChange(transport);
        }

        /// <summary>
        /// Ignores updates once the connection is Closed, Failing or Failed, and returns false
        /// then. The lock covers only that check, so the reaction below runs outside
        /// ConnectionLock. Started re-evaluates overall readiness, Stopped unmaps the transport,
        /// and Failed shuts the connection down.
        /// </summary>
        private bool DoProcessMediaTransportStateChange(IMediaTransport transport)
        {
            lock (this.ConnectionLock)
            {
                if (this.State == ConnectionState.Closed || this.State == ConnectionState.Failing || this.State == ConnectionState.Failed)
                {
                    return false;
                }
            }

            RtpState state = transport.State;
            if (state == RtpState.Started)
            {
                this.ProcessTopTransportConnected();
            }
            else if (state == RtpState.Stopped)
            {
                this.ProcessMediaTransportDown(transport);
            }
            else if (state == RtpState.Failed)
            {
                Error error = new Error(ErrorCode.MediaTransportFailed, new Exception("Media Transport failed."));
                this.ShutdownOnFailure(error, TransportType.MediaTransport, transport.Id);
            }
            return true;
        }

        /// <summary>
        /// A null listener is mapped to Failed but then returns at the lock check, so nothing
        /// happens. Started re-evaluates overall readiness and Stopped continues teardown of the
        /// stream's cores. All other states are ignored, including Failed, which has no case.
        /// </summary>
        private void ProcessRtpListenerStateChange(VALMEBEX.IceLink.Rtp.Listener transport)
        {
            RtpState state = transport == null ? RtpState.Failed : transport.State;

            lock (this.ConnectionLock)
            {
                if (this.State == ConnectionState.Closed || this.State == ConnectionState.Failing || this.State == ConnectionState.Failed || transport == null)
                {
                    return;
                }
            }

            switch (state)
            {
                case RtpState.New:
                    break;
                case RtpState.Starting:
                    break;
                case RtpState.Started:

                    this.ProcessTopTransportConnected();
                    break;
                case RtpState.Stopping:
                    break;
                case RtpState.Stopped:

                    this.ProcessRtpListenerDown(transport);
                    break;
            }
        }

        /// <summary>
        /// Detaches a stopped RTP transport from its stream. Removes the id mapping and both frame
        /// handlers, and clears the stream's RtpTransport. A transport whose id is not mapped only
        /// loses its state handler.
        /// </summary>
        private void ProcessMediaTransportDown(IMediaTransport transport)
        {
            transport.OnStateChange -= this.ProcessMediaTransportStateChange;
            try
            {
                if (transport is AudioTransport)
                {
                    if (this._StreamForAudioTransport.ContainsKey(transport.Id))
                    {
                        // The entry is removed as soon as it is read, so a repeated Stopped event
                        // finds nothing to do.
                        Stream stream = this._StreamForAudioTransport[transport.Id];
                        this._StreamForAudioTransport.Remove(transport.Id);
                        AudioStream audioStream = (AudioStream)stream;

                        VALMEBEX.IceLink.Rtp.Transport<AudioFrame, AudioBuffer, AudioBufferCollection, AudioFormat, AudioFormatCollection> audioRtpTransport = audioStream.RtpTransport;
                        if (audioRtpTransport != null)
                        {
                            audioRtpTransport.OnReceiveControlFrames -= audioStream.ReceiveControlFrames;
                            audioRtpTransport.OnReceiveFrame -= audioStream.ReceiveFrame;

                            if (transport is AudioTransport)
                            {
                                audioStream.RtpTransport = null;
                            }
                        }
                    }
                }
                else if (transport is VideoTransport)
                {
                    if (this._StreamForVideoTransport.ContainsKey(transport.Id))
                    {
                        Stream stream = this._StreamForVideoTransport[transport.Id];
                        this._StreamForVideoTransport.Remove(transport.Id);
                        VideoStream videoStream = (VideoStream)stream;

                        VALMEBEX.IceLink.Rtp.Transport<VideoFrame, VideoBuffer, VideoBufferCollection, VideoFormat, VideoFormatCollection> videoRtpTransport = videoStream.RtpTransport;
                        if (videoRtpTransport != null)
                        {
                            videoRtpTransport.OnReceiveControlFrames -= videoStream.ReceiveControlFrames;
                            videoRtpTransport.OnReceiveFrame -= videoStream.ReceiveFrame;

                            if (transport is VideoTransport)
                            {
                                videoStream.RtpTransport = null;
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                String message = String.Format("No Dtls transport found for Reliable Data Transport while shutting down. Will attempt to close all remaining inner transports.");
                _log.Error(message, ex);
                this.ShutdownOnFailure(new Error(ErrorCode.ConnectionInvalidArchitecture, ex), TransportType.SctpTransport, transport.Id);
            }
        }

        /// <summary>
        /// A listener id is mapped in the same dictionaries as its transport, so the video map is
        /// tried first, then the audio map. After unmapping, the stream leaves its DTLS transport's
        /// list, and each distinct core it uses is offered for closing: RTP, a separate RTCP core
        /// and a separate bundle core.
        /// </summary>
        private void ProcessRtpListenerDown(VALMEBEX.IceLink.Rtp.Listener listener)
        {
            listener.OnStateChange -= this.ProcessRtpListenerStateChange;
            try
            {
                Stream stream = null;
                if (this._StreamForVideoTransport.ContainsKey(listener.Id))
                {
                    stream = this._StreamForVideoTransport[listener.Id];
                    this._StreamForVideoTransport.Remove(listener.Id);
                }
                else if (this._StreamForAudioTransport.ContainsKey(listener.Id))
                {
                    stream = this._StreamForAudioTransport[listener.Id];
                    this._StreamForAudioTransport.Remove(listener.Id);
                }

                if (stream != null)
                {
                    CoreTransport rtpTransport = stream.CoreTransportRtp;
                    CoreTransport rtcpTransport = stream.CoreTransportRtcp;
                    CoreTransport bundledTransport = stream.BundleCoreTransport;

                    VALMEBEX.IceLink.Dtls.Transport dtlsTransport = rtpTransport.DtlsTransport;
                    if (dtlsTransport != null)
                    {
                        this.RemoveFromDictionaryList(this._StreamsForDtlsTransport, dtlsTransport.Id, stream);
                    }
                    if (rtpTransport != null)
                    {
                        this.StreamReadyToCloseTransport(rtpTransport);
                        // RTCP and bundle cores are offered only when their ids differ from the
                        // RTP core, so a shared core is not processed twice.
                        if (rtcpTransport != null && rtcpTransport.Id != rtpTransport.Id)
                        {
                            this.StreamReadyToCloseTransport(rtcpTransport);
                        }
                        if (bundledTransport != null && bundledTransport.Id != rtpTransport.Id)
                        {
                            this.StreamReadyToCloseTransport(bundledTransport);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                String message = String.Format("No Dtls transport found for Reliable Data Transport while shutting down. Will attempt to close all remaining inner transports.");
                _log.Error(message, ex);
                this.ShutdownOnFailure(new Error(ErrorCode.ConnectionInvalidArchitecture, ex), TransportType.SctpTransport, listener.Id);
            }
        }

        /// <summary>
        /// Stops a core transport only when every stream mapped to its ICE transport has a top
        /// transport that is absent, Stopped/Closed or Failed. For example, an ICE transport shared
        /// by bundled audio and video stays up until both listeners are Stopped. With no ICE
        /// transport or no mapped streams the core is stopped at once. An unexpected stream type
        /// throws.
        /// </summary>
        private void StreamReadyToCloseTransport(CoreTransport coreTransport)
        {
            Ice.Transport iceTransport = coreTransport.IceTransport;
            Boolean allTransportsClosed = true;
            if (iceTransport != null)
            {
                List<Stream> streams = null;
                if (this._StreamsForIceTransport.TryGetValue(iceTransport.Id, out streams))
                {
                    foreach (var stream in streams)
                    {
                        if (stream.Type == StreamType.Application)
                        {
                            SctpTransport sctpTransport = ((DataStream)stream).SctpTransport;
                            // For data streams the SCTP transport is the one checked, not the
                            // reliable transport above it.
                            if (sctpTransport != null &&
                                sctpTransport.State != SctpState.Closed &&
                                sctpTransport.State != SctpState.Failed)
                            {
                                allTransportsClosed = false;
                            }
                        }
                        else if (stream.Type == StreamType.Video)
                        {
                            VALMEBEX.IceLink.Rtp.Listener videoListener = ((VideoStream)stream).RtpTransport == null ? null : ((VideoStream)stream).RtpTransport.Listener;
                            if (videoListener != null &&
                                videoListener.State != RtpState.Stopped &&
                                videoListener.State != RtpState.Failed)
                            {
                                allTransportsClosed = false;
                            }
                        }
                        else if (stream.Type == StreamType.Audio)
                        {
                            VALMEBEX.IceLink.Rtp.Listener audioListener = ((AudioStream)stream).RtpTransport == null ? null : ((AudioStream)stream).RtpTransport.Listener;
                            if (audioListener != null &&
                                audioListener.State != RtpState.Stopped &&
                                audioListener.State != RtpState.Failed)
                            {
                                allTransportsClosed = false;
                            }
                        }
                        else
                        {
                            throw new Exception(String.Format("Unexpected stream type {0}", stream.Type.ToString()));
                        }
                    }
                }
            }
            if (allTransportsClosed)
            {
                this.StopStreamCore(coreTransport);
            }
        }

        /// <summary>
        /// Handles SCTP state changes under ConnectionLock. Nothing runs once the connection is
        /// Closed, Failing or Failed, and New and Connecting are ignored. Connected starts the
        /// reliable data transport. Failed or Closed fail the connection while it runs, and
        /// continue teardown during Closing.
        /// </summary>
        private void ProcessSctpTransportStateChange(SctpTransport transport)
        {
            SctpState state = transport.State;

            lock (this.ConnectionLock)
            {
                if (this.State == ConnectionState.Closed || this.State == ConnectionState.Failing || this.State == ConnectionState.Failed || state == SctpState.New)
                {
                    return;
                }

                if (state == SctpState.Connecting)
                {
                    return;
                }
                else if (state == SctpState.Connected)
                {
                    try
                    {
                        // The indexer throws when the transport is not mapped; the catch turns
                        // that into a shutdown.
                        DataStream stream = this._StreamForSctpTransport[transport.Id];
                        Reliable.Transport reliableDataTransport = stream.ReliableDataTransport;
                        if (stream.Bundled)
                        {
                            DtlsRole dtlsRole = stream.BundleCoreTransport.DtlsTransport.LocalParameters.Role;
                            // Passes true as the first argument when the local DTLS role is
                            // Server, and the offerer flag as the second. A bundled stream reads
                            // the role from its bundle core, any other stream from its RTP core.
                            reliableDataTransport.Start(dtlsRole == DtlsRole.Server, this._IsOfferer);
                        }
                        else
                        {
                            DtlsRole dtlsRole = stream.CoreTransportRtp.DtlsTransport.LocalParameters.Role;
                            reliableDataTransport.Start(dtlsRole == DtlsRole.Server, this._IsOfferer);
                        }
                        return;
                    }
                    catch (Exception ex)
                    {
                        String message = String.Format("SCTP transport started but corresponding reliable data transport cannot be found for the data stream on connection {0}.", this.Id);
                        _log.Error(message, ex);
                        Error error = new Error(ErrorCode.ConnectionInvalidArchitecture, ex);
                        this.ShutdownOnFailure(error, TransportType.SctpTransport, transport.Id);
                    }
                }
                else if (state == SctpState.Failing)
                {
                }
                else if (state == SctpState.Closing)
                {
                }
                else if (state == SctpState.Failed || state == SctpState.Closed)
                {
                    if (!this.IsTerminatingOrTerminated)
                    {
                        Error error = null;
                        // A Failed transport reports its own error; a plain Closed one is reported
                        // as an unexpected shutdown.
                        if (state == SctpState.Failed)
                        {
                            error = transport.Error;
                            _log.Error(String.Format("{0}. Connection {1} will shut down.", error.GetDescription(), this.Id));
                        }
                        else
                        {
                            String message = "SCTP transport shut down unexpectedly. Connection will shut down.";
                            error = new Error(ErrorCode.ConnectionTransportClosed, new Exception(message));
                        }
                        this.ShutdownOnFailure(error, TransportType.SctpTransport, transport.Id);
                    }
                    else
                    {
                        if (this.State == ConnectionState.Closing || this.State == ConnectionState.Failing)
                        {
                            this.ProcessSctpTransportDown(transport);
                        }
                        else if (this.State == ConnectionState.Closed || this.State == ConnectionState.Failed)
                        {
                            _log.Debug(String.Format("SCTP transport reports being in {1} state, but connection {0} is already closed.", this.Id, state.ToString()));
                            transport.OnStateChange -= this.ProcessSctpTransportStateChange;
                        }
                    }
                }
            }

            return;
        }

        /// <summary>
        /// Continues teardown below SCTP. Unmaps the data stream, removes it from its RTP core's
        /// DTLS list, and offers its RTP core, plus a distinct bundle core, for closing.
        /// </summary>
        private void ProcessSctpTransportDown(SctpTransport transport)
        {
            transport.OnStateChange -= this.ProcessSctpTransportStateChange;
            try
            {
                DataStream stream = this._StreamForSctpTransport[transport.Id];
                this._StreamForSctpTransport.Remove(transport.Id);

                CoreTransport rtpTransport = stream.CoreTransportRtp;
                CoreTransport bundledTransport = stream.BundleCoreTransport;

                this.RemoveFromDictionaryList(this._StreamsForDtlsTransport, rtpTransport.DtlsTransport.Id, stream);
                this.StreamReadyToCloseTransport(rtpTransport);
                if (bundledTransport != null && rtpTransport.Id != bundledTransport.Id)
                {
                    this.StreamReadyToCloseTransport(bundledTransport);
                }
            }
            catch (Exception ex)
            {
                String message = String.Format("No Dtls transport found for Reliable Data Transport while shutting down. Will attempt to close all remaining inner transports.");
                _log.Error(message, ex);
                this.ShutdownOnFailure(new Error(ErrorCode.ConnectionInvalidArchitecture, ex), TransportType.SctpTransport, transport.Id);
            }
        }

        /// <summary>
        /// A null channel is treated as Failed. A Connected channel may complete the connection, so
        /// readiness is re-checked. Closing, Closed and Failed channels are unsubscribed and
        /// otherwise ignored.
        /// </summary>
        private void ProcessReliableDataChannelStateChange(DataChannel channel)
        {
            DataChannelState state = channel == null ? DataChannelState.Failed : channel.State;

            switch (state)
            {
                case DataChannelState.New:
                    break;
                case DataChannelState.Connecting:
                    break;
                case DataChannelState.Connected:
                    this.ProcessTopTransportConnected();
                    break;
                case DataChannelState.Closing:
                    channel.OnStateChange -= this.ProcessReliableDataChannelStateChange;
                    break;
                case DataChannelState.Closed:
                    channel.OnStateChange -= this.ProcessReliableDataChannelStateChange;
                    break;
                case DataChannelState.Failed:
                    channel.OnStateChange -= this.ProcessReliableDataChannelStateChange;
                    break;
            }
        }

        /// <summary>
        /// Updates are ignored while the transport is New or Opening, and once the connection is
        /// Closed, Failing or Failed. Connected needs no action. Failed, Closing or Closed while
        /// the connection is not itself Closing is an unexpected loss and fails the connection.
        /// During Closing, only Closed continues teardown toward SCTP.
        /// </summary>
        private void ProcessReliableDataTransportStateChange(Reliable.Transport transport)
        {
            ReliableState state = transport.State;

            lock (this.ConnectionLock)
            {
                if (this.State == ConnectionState.Closed || this.State == ConnectionState.Failing || this.State == ConnectionState.Failed || state == ReliableState.New || state == ReliableState.Opening)
                {
                    return;
                }

                if (state == ReliableState.Connected)
                {
                    return;
                }
                else if (state == ReliableState.Failed || state == ReliableState.Closing || state == ReliableState.Closed)
                {
                    if (this.State != ConnectionState.Closing && this.State != ConnectionState.Closed)
                    {
                        Error error = null;
                        if (state == ReliableState.Failed)
                        {
                            error = transport.Error;
                            // A Failed transport may carry no error, in which case only a generic
                            // line is logged.
                            if (error != null)
                            {
                                _log.Error(String.Format("{0}. Connection {1} will shut down.", error.GetDescription(), this.Id));
                            }
                            else
                            {
                                _log.Error(String.Format("Connection {0} will shut down.", this.Id));
                            }
                        }
                        else
                        {
                            String message = "Reliable Transport shut down unexpectedly. Connection will shut down.";
                            error = new Error(ErrorCode.ConnectionTransportClosed, new Exception(message));
                        }
                        this.ShutdownOnFailure(error, TransportType.ReliableDataTransport, transport.Id);
                    }
                    else
                    {
                        if (this.State == ConnectionState.Closing || this.State == ConnectionState.Failing)
                        {
                            if (state == ReliableState.Closed)
                            {
                                this.ProcessReliableDataTransportDown(transport);
                            }
                        }
                        else if (this.State == ConnectionState.Closed || this.State == ConnectionState.Failed)
                        {
                            _log.Debug(String.Format("ReliableData transport reports being in {1} state, but Connection {0} is already closed.", this.Id, state.ToString()));
                            transport.OnStateChange -= this.ProcessReliableDataTransportStateChange;
                        }
                    }
                }
            }

            return;
        }

        /// <summary>
        /// Unmaps the reliable transport and stops the SCTP transport under it; SCTP's Closed state
        /// then carries teardown further down.
        /// </summary>
        private void ProcessReliableDataTransportDown(Reliable.Transport transport)
        {
            transport.OnStateChange -= this.ProcessReliableDataTransportStateChange;
            try
            {
                DataStream stream = this._StreamForReliableDataTransport[transport.Id];
                this._StreamForReliableDataTransport.Remove(transport.Id);

                SctpTransport sctpTransport = stream.SctpTransport;
                if (sctpTransport != null)
                {
                    sctpTransport.Stop();
                }
            }
            catch (Exception ex)
            {
                String message = String.Format("No Sctp transport found for Reliable Data Transport while shutting down. Will attempt to close all remaining inner transports.");
                _log.Debug(message, ex);
                this.ShutdownOnFailure(new Error(ErrorCode.ConnectionInvalidArchitecture, ex), TransportType.ReliableDataTransport, transport.Id);
            }
        }
        #endregion

        /// <summary>
        /// Overrides state changes to manage scheduled work. Closed and Failed stop the scheduler
        /// first, apply the state only once that stop finishes or fails, and return true straight
        /// away. Without a scheduler they apply immediately. Connected starts RTT logging, and
        /// Closing and Failing cancel the connection timeout and RTT logging.
        /// </summary>
        internal override bool SetState(ConnectionState state, Error error)
        {
            Scheduler scheduler = this._Scheduler;
            if (state == ConnectionState.Closed || state == ConnectionState.Failed)
            {
                if (scheduler != null)
                {
                    // The final state is applied from the scheduler stop's callbacks, so observers
                    // see Closed or Failed only after scheduled work ended.
                    scheduler.Stop().Then(delegate(Object x)
                    {
                        this.Finalise(state, error);
                    }).Fail(delegate(Exception x)
                    {
                        this.Finalise(state, error);
                    });
                    return true;
                }
            }
            else if (state == ConnectionState.Connected)
            {
                scheduler.Add(this._LogRTT);
            }
            else if (state == ConnectionState.Failing || state == ConnectionState.Closing)
            {
                scheduler.Remove(this._EstablishConnectionTimeoutSI);
                scheduler.Remove(this._LogRTT);
            }
            return base.SetState(state, error);
        }

        /// <summary>
        /// Applies the final state through the base class directly, skipping the scheduler handling
        /// in SetState.
        /// </summary>
        private void Finalise(ConnectionState state, Error error)
        {
            base.SetState(state, error);
        }

        private Scheduler _Scheduler;
        /// <summary>
        /// Connection timeout item, armed in ProcessStateChange and removed when the connection
        /// starts closing or failing.
        /// </summary>
        private ScheduledItem _EstablishConnectionTimeoutSI;

        /// <summary>
        /// Re-checked whenever a top transport comes up. Walks enabled streams that are not
        /// Inactive. A data stream is ready when all its channels are Connected, or, with no
        /// channels, when SCTP is Connected. Audio and video need both RTP transport and listener
        /// Started. The first stream that is not ready returns false, even though earlier ready
        /// streams were already moved from Connecting to Connected. Only when all pass does a
        /// Connecting connection become Connected.
        /// </summary>
        private bool ProcessTopTransportConnected()
        {
            lock (this.ConnectionLock)
            {
                foreach (Stream stream in this.Streams)
                {
                    if (stream.Type == StreamType.Application && !stream.Disabled && stream.Direction != StreamDirection.Inactive)
                    {
                        DataStream dataStream = (DataStream)stream;
                        DataChannel[] innerChannels = dataStream.Channels;
                        if (innerChannels == null || innerChannels.Length == 0)
                        {
                            SctpTransport sctpTransport = dataStream.SctpTransport;
                            if (sctpTransport != null)
                            {
                                if (sctpTransport.State != SctpState.Connected)
                                {
                                    return false;
                                }
                            }
                            else
                            {
                                return false;
                            }
                        }
                        else
                        {
                            foreach (DataChannel channel in dataStream.Channels)
                            {
                                if (channel.State != DataChannelState.Connected)
                                {
                                    return false;
                                }
                            }
                        }

                        // A data stream moves to Connected only from Connecting; streams in other
                        // states keep their state.
                        if (dataStream.State == StreamState.Connecting)
                        {
                            dataStream.SetState(StreamState.Connected);
                        }
                    }
                    else if (stream.Type == StreamType.Audio && !stream.Disabled && stream.Direction != StreamDirection.Inactive)
                    {
                        AudioStream audioStream = (AudioStream)stream;
                        VALMEBEX.IceLink.Rtp.Transport<AudioFrame, AudioBuffer, AudioBufferCollection, AudioFormat, AudioFormatCollection> audioRtpTransport = audioStream.RtpTransport;
                        if (audioRtpTransport == null)
                        {
                            return false;
                        }
                        if (audioRtpTransport.State != RtpState.Started)
                        {
                            return false;
                        }
                        VALMEBEX.IceLink.Rtp.Listener audioRtpListener = audioRtpTransport.Listener;
                        if (audioRtpListener == null)
                        {
                            return false;
                        }
                        if (audioRtpListener.State != RtpState.Started)
                        {
                            return false;
                        }

                        if (audioStream.State == StreamState.Connecting)
                        {
                            audioStream.SetState(StreamState.Connected);
                        }
                    }
                    else if (stream.Type == StreamType.Video && !stream.Disabled && stream.Direction != StreamDirection.Inactive)
                    {
                        VideoStream videoStream = (VideoStream)stream;
                        VALMEBEX.IceLink.Rtp.Transport<VideoFrame, VideoBuffer, VideoBufferCollection, VideoFormat, VideoFormatCollection> videoRtpTransport = videoStream.RtpTransport;
                        if (videoRtpTransport == null)
                        {
                            return false;
                        }
                        if (videoRtpTransport.State != RtpState.Started)
                        {
                            return false;
                        }
                        VALMEBEX.IceLink.Rtp.Listener videoRtpListener = videoRtpTransport.Listener;
                        if (videoRtpListener == null)
                        {
                            return false;
                        }
                        if (videoRtpListener.State != RtpState.Started)
                        {
                            return false;
                        }

                        if (videoStream.State == StreamState.Connecting)
                        {
                            videoStream.SetState(StreamState.Connected);
                        }
                    }
                }

                // The connection advances only from Connecting, so repeated calls after it is
                // Connected change nothing.
                if (this.State == ConnectionState.Connecting)
                {
                    this.SetState(ConnectionState.Connected);
                }
            }
            return true;
        }

        /// <summary>
        /// Builds all transports for the current streams, then starts gathering on each primary
        /// core. Secondary gatherers start from ProcessGathererStateChange. On error the connection
        /// moves through Failing to Failed, unless it is already Closing or Closed, and false is
        /// returned.
        /// </summary>
        private bool InitialiseInternalTransports(BundleGroup[] bundleGroups)
        {
            lock (this.ConnectionLock)
            {
                Error error = this.BuildStreamTransports(bundleGroups);

                if (error != null && this.State != ConnectionState.Closed && this.State != ConnectionState.Closing)
                {
                    // Logging and the Failed state follow only when the Failing transition was
                    // accepted, so an earlier failure is not reported twice.
                    if (SetState(ConnectionState.Failing, error))
                    {
                        _log.Error(String.Format("Connection: internal transports could not be initialised: {0}", error.GetDescription()));
                        this.SetState(ConnectionState.Failed);
                    }
                    return false;
                }
                else if (error != null)
                {
                    return false;
                }
                else
                {
                    // Gathering stops at the first core whose gatherer fails to start.
                    foreach (CoreTransport coreTransport in this._PrimaryCoreTransports)
                    {
                        error = this.CommenceGathering(coreTransport);

                        if (error != null && this.State != ConnectionState.Closed && this.State != ConnectionState.Closing)
                        {
                            if (SetState(ConnectionState.Failing, error))
                            {
                                _log.Error(String.Format("Cannot start gathering: {0}", error.GetDescription()));
                                this.SetState(ConnectionState.Failed);
                            }
                            return false;
                        }
                        else if (error != null)
                        {
                            return false;
                        }
                    }
                    return true;
                }
            }
        }

        /// <summary>
        /// Called after every successful SetDescription, but acts only while Initializing;
        /// otherwise it returns false. Moves to Connecting and starts every core, primary ones
        /// first. The first start error sets Failing, then Failed.
        /// </summary>
        private bool BeginConnectingToPeer()
        {
            bool result;
            lock (this.ConnectionLock)
            {
                if (this.State != ConnectionState.Initializing)
                {
                    return false;
                }
                this.SetState(ConnectionState.Connecting);
                Error error = null;
                List<CoreTransport> coreTransports = this._PrimaryCoreTransports;
                // coreTransports refers to the _PrimaryCoreTransports list itself, so the
                // secondary cores are appended into that list.
                coreTransports.AddRange(this._SecondaryCoreTransports);

                var coreTransportsIterator = coreTransports.GetEnumerator();
                while (coreTransportsIterator.MoveNext())
                {
                    error = this.StartStreamCore(coreTransportsIterator.Current);
                    if (error != null)
                    {
                        if (SetState(ConnectionState.Failing, error))
                        {
                            _log.Error(String.Format("Cannot start internal transport core: {0}", error.GetDescription()));
                            this.SetState(ConnectionState.Failed);
                        }
                        return false;
                    }
                }
                result = true;
            }
            return result;
        }

        /// <summary>
        /// Adds or removes a media stream's bandwidth-adaptation scheduled items. Acts only while
        /// Connected, Closing or Failing. In Closing or Failing the items are removed even when the
        /// policy is Enabled. For video the REMB item is added only when REMB is enabled, but it is
        /// removed in every removal case.
        /// </summary>
        private void ProcessBandwidthAdaptationPolicyChanged(Stream stream)
        {
            lock (this.ConnectionLock)
            {
                // closing covers both Closing and Failing.
                Boolean closing = this.State == ConnectionState.Closing || this.State == ConnectionState.Failing;
                if (this.State == ConnectionState.Connected || closing)
                {
                    if (stream.Type == StreamType.Video)
                    {
                        VideoStream videoStream = (VideoStream)stream;
                        VALMEBEX.IceLink.Rtp.Transport<VideoFrame, VideoBuffer, VideoBufferCollection, VideoFormat, VideoFormatCollection> videoRtpTransport = videoStream.RtpTransport;
                        Boolean bwaon = (videoStream.BandwidthAdaptationPolicy == BandwidthAdaptationPolicy.Enabled) && !closing;
                        if (videoRtpTransport != null && bwaon)
                        {
                            if (videoStream.RembEnabled)
                            {
                                ScheduledItem dispatchRembSI = videoRtpTransport.DispatchRembSI;
                                this._Scheduler.Add(dispatchRembSI);
                            }
                            ScheduledItem processBandwidthStatsSI = videoRtpTransport.ProcessBandwidthStatsSI;
                            this._Scheduler.Add(processBandwidthStatsSI);
                            ScheduledItem startCollectingBWStatsSI = videoRtpTransport.StartCollectingBWStatsSI;
                            this._Scheduler.Add(startCollectingBWStatsSI);
                        }
                        else if (videoRtpTransport != null)
                        {
                            ScheduledItem dispatchRembSI = videoRtpTransport.DispatchRembSI;
                            this._Scheduler.Remove(dispatchRembSI);
                            ScheduledItem processBandwidthStatsSI = videoRtpTransport.ProcessBandwidthStatsSI;
                            this._Scheduler.Remove(processBandwidthStatsSI);
                            ScheduledItem startCollectingBWStatsSI = videoRtpTransport.StartCollectingBWStatsSI;
                            this._Scheduler.Remove(startCollectingBWStatsSI);
                        }
                    }
                    else if (stream.Type == StreamType.Audio)
                    {
                        AudioStream audioStream = (AudioStream)stream;
                        VALMEBEX.IceLink.Rtp.Transport<AudioFrame, AudioBuffer, AudioBufferCollection, AudioFormat, AudioFormatCollection> audioRtpTransport = audioStream.RtpTransport;
                        Boolean bwaon = (audioStream.BandwidthAdaptationPolicy == BandwidthAdaptationPolicy.Enabled) && !closing;
                        if (audioRtpTransport != null && bwaon)
                        {
                            ScheduledItem processBandwidthStatsSI = audioRtpTransport.ProcessBandwidthStatsSI;
                            this._Scheduler.Add(processBandwidthStatsSI);
                            ScheduledItem startCollectingBWStatsSI = audioRtpTransport.StartCollectingBWStatsSI;
                            this._Scheduler.Add(startCollectingBWStatsSI);
                        }
                        else if (audioRtpTransport != null)
                        {
                            ScheduledItem processBandwidthStatsSI = audioRtpTransport.ProcessBandwidthStatsSI;
                            this._Scheduler.Remove(processBandwidthStatsSI);
                            ScheduledItem startCollectingBWStatsSI = audioRtpTransport.StartCollectingBWStatsSI;
                            this._Scheduler.Remove(startCollectingBWStatsSI);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Runs after the base class handles a state change. Initializing starts the scheduler, and
        /// with LegacyTimeout it also arms the connection timeout from that point; otherwise the
        /// timeout is armed on Connecting. Connected, Closing and Failing refresh
        /// bandwidth-adaptation scheduling for each stream. Closed and Failed unsubscribe the
        /// policy handlers.
        /// </summary>
        protected override void ProcessStateChange()
        {
            base.ProcessStateChange();
            if (this.State == ConnectionState.Initializing)
            {
                this._Scheduler.Start();
                if (this.LegacyTimeout)
                {
                    this._EstablishConnectionTimeoutSI = new ScheduledItem(this.EstablishConnectionTimeout, this.Timeout, ScheduledItem.Unset, ScheduledItem.Unset, 1);
                    this._Scheduler.Add(this._EstablishConnectionTimeoutSI);
                }
            }
            else if (this.State == ConnectionState.Connecting)
            {
                if (!this.LegacyTimeout)
                {
                    this._EstablishConnectionTimeoutSI = new ScheduledItem(this.EstablishConnectionTimeout, this.Timeout, ScheduledItem.Unset, ScheduledItem.Unset, 1);
                    this._Scheduler.Add(this._EstablishConnectionTimeoutSI);
                }
            }
            else if (this.State == ConnectionState.Connected || this.State == ConnectionState.Closing || this.State == ConnectionState.Failing)
            {
                foreach (Stream stream in this.Streams)
                {
                    this.ProcessBandwidthAdaptationPolicyChanged(stream);
                }
            }
            else if (this.State == ConnectionState.Closed || this.State == ConnectionState.Failed)
            {
                foreach (Stream stream in this.Streams)
                {
                    if (stream.Type == StreamType.Audio)
                    {
                        ((AudioStream)stream).OnBandwidthAdaptationPolicyChange -= this.ProcessBandwidthAdaptationPolicyChanged;
                    }
                    else if (stream.Type == StreamType.Video)
                    {
                        ((VideoStream)stream).OnBandwidthAdaptationPolicyChange -= this.ProcessBandwidthAdaptationPolicyChanged;
                    }
                }
            }
        }

        /// <summary>
        /// Initialize a connection.
        /// </summary>
        /// <param name="stream">The stream to initialize the connection with.</param>
        public Connection(Stream stream) : this(new Stream[] { stream })
        {
        }

        /// <summary>
        /// Random 64-bit value set in Initialize and passed to every ICE transport start.
        /// </summary>
        private long _IceTieBreaker = -1;
        /// <summary>
        /// ICE transports by id: the set that UpdateIceConnectionsState aggregates and
        /// VerifyConnectivity walks.
        /// </summary>
        private Dictionary<String, Ice.Transport> _IceTransports = new Dictionary<String, Ice.Transport>();
        /// <summary>
        /// Bundle transports by id, removed when stopped in StopStreamCore or
        /// SimpleNonGracefulShutdown.
        /// </summary>
        private Dictionary<String, BundleTransport> _BundleTransports = new Dictionary<String, BundleTransport>();

        /// <summary>
        /// DTLS transports by id, added in DoBuildCoreTransport.
        /// </summary>
        private Dictionary<String, VALMEBEX.IceLink.Dtls.Transport> _DtlsTransports = new Dictionary<String, VALMEBEX.IceLink.Dtls.Transport>();
        private readonly Object _DtlsCertificatesLock = new Object();
        private DtlsCertificate[] _LocalDtlsCertificates;

        /// <summary>
        /// Primary holds one core per stream or per bundle group. Secondary holds the separate RTCP
        /// cores when RTP and RTCP are not multiplexed.
        /// </summary>
        private List<CoreTransport> _PrimaryCoreTransports = new List<CoreTransport>();
        private List<CoreTransport> _SecondaryCoreTransports = new List<CoreTransport>();

        /// <summary>
        /// Reverse maps from transport ids to the cores and streams using them. Handlers use them
        /// to find what a state change affects, and teardown removes entries as layers close. Lists
        /// hold several entries when streams share a transport.
        /// </summary>
        private Dictionary<String, List<CoreTransport>> _CoreTransportsForGatherer = new Dictionary<String, List<CoreTransport>>();
        private Dictionary<String, CoreTransport> _CoreTransportForIceTransport = new Dictionary<String, CoreTransport>();
        private Dictionary<String, CoreTransport> _CoreTransportForDtlsTransport = new Dictionary<String, CoreTransport>();
        private Dictionary<String, List<Stream>> _StreamsForDtlsTransport = new Dictionary<String, List<Stream>>();
        private Dictionary<String, List<Stream>> _StreamsForIceTransport = new Dictionary<String, List<Stream>>();
        private Dictionary<String, DataStream> _StreamForSctpTransport = new Dictionary<String, DataStream>();
        private Dictionary<String, DataStream> _StreamForReliableDataTransport = new Dictionary<String, DataStream>();
        /// <summary>
        /// Keyed by both an RTP transport's id and its listener's id, each pointing at the same
        /// stream.
        /// </summary>
        private Dictionary<String, AudioStream> _StreamForAudioTransport = new Dictionary<String, AudioStream>();
        private Dictionary<String, VideoStream> _StreamForVideoTransport = new Dictionary<String, VideoStream>();

        /// <summary>
        /// Initialize a connection.
        /// </summary>
        /// <param name="streams">The streams to initialize the connection with.</param>
        public Connection(Stream[] streams) : base(new Object())
        {
            this.Initialize(streams);
        }

        private VirtualAdapter _VirtualAdapter;

        /// <summary>
        /// Test hook that routes every socket created for gathering through virtual UDP and TCP
        /// sockets on the adapter, and sets the private IP to the adapter's address. Gather options
        /// copy the socket factories when a gatherer is built, so only gatherers created afterwards
        /// use them.
        /// </summary>
        internal void Virtualize(VirtualAdapter virtualAdapter)
        {
            this._VirtualAdapter = virtualAdapter;
            this.CreateDatagramSocket = this.CreateVirtualDatagramSocket;
            this.CreateStreamSocket = this.CreateVirtualStreamSocket;
            this.PrivateIPAddress = this._VirtualAdapter.IPAddress;
        }

        private DatagramSocket CreateVirtualDatagramSocket(DatagramSocketCreateArgs args)
        {
            return new VALMEBEX.IceLink.Virtual.UdpSocket(this._VirtualAdapter, args.IPv6);
        }

        private StreamSocket CreateVirtualStreamSocket(StreamSocketCreateArgs args)
        {
            return new VALMEBEX.IceLink.Virtual.TcpSocket(this._VirtualAdapter, args.Server, args.IPv6, args.Secure);
        }

        /// <summary>
        /// Used for testing. This function will connect two Connections over the addresses specified.
        /// </summary>
        /// <param name="connection">The connection to connect to.</param>
        internal Future<Object> ConnectTo(Connection connection)
        {
            // Runs the whole offer/answer exchange with this connection as offerer and the
            // argument as answerer. Resolves with null once both sides hold both descriptions, and
            // rejects on the first failing step.
            Promise<Object> promise = new Promise<Object>();
            try
            {
                Connection.DoConnectTo(promise, this, connection);
            }
            catch (Exception ex)
            {
                promise.Reject(ex);
            }
            return promise;
        }

        /// <summary>
        /// Each step runs in the previous step's success callback: create an offer, set it locally,
        /// set it remotely on the answerer, create an answer, set it there locally, and set it here
        /// remotely. Every step forwards its error to the same promise.
        /// </summary>
        private static void DoConnectTo(Promise<Object> promise, Connection offerConnection, Connection answerConnection)
        {
            offerConnection.CreateOffer().Then(delegate(SessionDescription offer)
            {
                offerConnection.SetLocalDescription(offer).Then(delegate(SessionDescription localOfferDescription)
                {
                    answerConnection.SetRemoteDescription(localOfferDescription).Then(delegate(SessionDescription remoteOfferDescription)
                    {
                        answerConnection.CreateAnswer().Then(delegate(SessionDescription answer)
                        {
                            answerConnection.SetLocalDescription(answer).Then(delegate(SessionDescription localAnswerDescription)
                            {
                                offerConnection.SetRemoteDescription(localAnswerDescription).Then(delegate(SessionDescription remoteAnswerDescription)
                                {
                                    promise.Resolve(null);
                                }, delegate(Exception ex)
                                {
                                    promise.Reject(ex);
                                });
                            }, delegate(Exception ex)
                            {
                                promise.Reject(ex);
                            });
                        }, delegate(Exception ex)
                        {
                            promise.Reject(ex);
                        });
                    }, delegate(Exception ex)
                    {
                        promise.Reject(ex);
                    });
                }, delegate(Exception ex)
                {
                    promise.Reject(ex);
                });
            }, delegate(Exception ex)
            {
                promise.Reject(ex);
            });
        }

        /// <summary>
        /// The actual peer connection instance.
        /// </summary>
        protected override Connection Instance
        {
            get
            {
                return this;
            }
        }

        /// <summary>
        /// When bundling is not Disabled, marks the SDES mid header extension as negotiated on each
        /// audio and video stream. With Disabled the policies are left as they are.
        /// </summary>
        private void UpdateMidPolicies()
        {
            lock (this.ConnectionLock)
            {
                if (this.BundlePolicy != BundlePolicy.Disabled)
                {
                    foreach (Stream stream in this.Streams)
                    {
                        if (stream.Type == StreamType.Audio)
                        {
                            ((AudioStream)stream).SdesMidPolicy = MediaHeaderExtensionPolicy.Negotiated;
                        }
                        else if (stream.Type == StreamType.Video)
                        {
                            ((VideoStream)stream).SdesMidPolicy = MediaHeaderExtensionPolicy.Negotiated;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Constructor body. Checks the license, creates the RTT log item, seeds certificates from
        /// the static default and creates a scheduler sharing ConnectionLock. Then it sets ICE
        /// defaults: any port, IPv4 and IPv6, request limits and timeouts. It starts in the
        /// controlling ICE role, draws a random tie-breaker, and registers the initial streams.
        /// </summary>
        private void Initialize(Stream[] streams)
        {
            License.CheckKey();

            this._LogRTT = new ScheduledItem(LogRTT, 0, 60000, ScheduledItem.Unset, ScheduledItem.Unset);

            // Copies the static default reference. If it is null, the first read of
            // LocalDtlsCertificates generates a certificate.
            this._LocalDtlsCertificates = Connection.DefaultLocalDtlsCertificates;
            this._Scheduler = new Scheduler(this.ConnectionLock);

            this.MultiplexPolicy = MultiplexPolicy.Required;
            this.IcePortRange = new IcePortRange();
            this.IceAddressTypes = new AddressType[]{ AddressType.IPv4, AddressType.IPv6};

            this.TcpConnectTimeout = 1000;
            this.TurnAllocateRequestLimit = 5;
            this.StunBindingRequestLimit = 5;
            this.StunRequestTimeout = 2000;
            // Controlling until a remote offer arrives, at which point DoSetRemoteDescription
            // switches to Controlled.
            this.IceRole = IceRole.Controlling;

            // Eight random bytes form the 64-bit ICE tie-breaker.
            byte[] bytes = new byte[8];
            LockedRandomizer.NextBytes(bytes);
            this._IceTieBreaker = VALMEBEX.Binary.FromBytes64(bytes, 0, false);

            this.RegisterStreams(streams, false);
        }

        /// <summary>
        /// Streams added by a remote renegotiation, built and started by
        /// StartRtpTransportForCachedNewStreams after the description is applied.
        /// </summary>
        private List<Stream> _CachedNewStreams = new List<Stream>();
        /// <summary>
        /// Empties the cache before processing. Each new audio or video stream is built onto the
        /// RTP core of the first non-bundled stream and started with key material from that core's
        /// DTLS transport. Data and other stream types throw.
        /// </summary>
        private void StartRtpTransportForCachedNewStreams()
        {
            var newStreams = this._CachedNewStreams.ToArray();
            this._CachedNewStreams.Clear();

            foreach (Stream stream in newStreams)
            {
                if (stream.Type == StreamType.Application)
                {
                    throw new Exception("Adding new stream of type Application to an existing connection is not supported.");
                }
                else if (stream.Type == StreamType.Audio || stream.Type == StreamType.Video)
                {
                    CoreTransport targetCoreTransport = this.FindExistingCoreTransportForBundling();
                    if (targetCoreTransport == null)
                    {
                        throw new Exception("Cannot find an existing CoreTransport to add a new media stream.");
                    }

                    // The target core is passed as both the RTP and the bundle core, with no RTCP
                    // core, so the stream shares the existing transport.
                    Error error = this.BuildMediaStream(stream, targetCoreTransport, null, targetCoreTransport);
                    if (error != null)
                    {
                        // A build error fails the connection, and the stream is then neither
                        // marked bundled nor started.
                        this.ShutdownOnFailure(error, TransportType.Unset, null);
                    }
                    else
                    {
                        // Marked bundled, so ProcessNewLocalCandidate raises no candidates for it
                        // and DoAddRemoteCandidate ignores candidates addressed to it.
                        stream.Bundled = true;
                        this.SetRtpHeaderExtensionsToTransports(stream);

                        VALMEBEX.IceLink.Dtls.Transport dtlsTransport = targetCoreTransport.DtlsTransport;

                        DataBuffer localCryptoKey = dtlsTransport.LocalKey;
                        DataBuffer remoteCryptoKey = dtlsTransport.RemoteKey;
                        DataBuffer localCryptoSalt = dtlsTransport.LocalSalt;
                        DataBuffer remoteCryptoSalt = dtlsTransport.RemoteSalt;
                        int srtpProtectionProfileCode = dtlsTransport.SelectedSrtpProtectionProfile;

                        this.StartRtpTransport(stream, srtpProtectionProfileCode, localCryptoKey, localCryptoSalt, remoteCryptoKey, remoteCryptoSalt);
                    }
                }
                else
                {
                    throw new Exception(String.Format("Adding new stream of type {0} to an existing connection is not supported.", stream.Type.ToString()));
                }
            }
        }

        /// <summary>
        /// Gets the Local ICE Parameters.
        /// </summary>
        /// <remarks>
        /// This value is auto-generated.
        /// </remarks>
        public IceParameters LocalIceParameters
        {
            // Created on first read under ConnectionLock, then shared by every stream and gatherer
            // of this connection.
            get
            {
                lock (this.ConnectionLock)
                {
                    if (this._LocalIceParameters == null)
                    {
                        this._LocalIceParameters = this.GenerateIceParameters();
                    }
                    return this._LocalIceParameters;
                }
            }
        }

        /// <summary>
        /// The username fragment is the first 8 characters of one generated id; the password is a
        /// second, whole generated id.
        /// </summary>
        private IceParameters GenerateIceParameters()
        {
            String iceUsernameFragment = Utility.GenerateId().Substring(0, 8);
            String icePassword = Utility.GenerateId();
            return new IceParameters(iceUsernameFragment, icePassword);
        }

        private IceParameters _LocalIceParameters;

        /// <summary>
        /// Set by ProcessGathererStateChange and SimpleNonGracefulShutdown; only the most recent
        /// item is kept here.
        /// </summary>
        private ScheduledItem _VerifyGatherersDownScheduledItem;

        /// <summary>
        /// Set true by CreateOffer and false by CreateAnswer. Passed to the reliable data transport
        /// when SCTP connects.
        /// </summary>
        private bool _IsOfferer = false;
        /// <summary>
        /// Attaches streams to this connection. A null stream, or one already tied to a connection,
        /// throws. Each stream gets the next index, the shared ICE parameters, the connection id,
        /// and ConnectionLock as its state lock. It also gets the bundle and ICE policies and, for
        /// media, one bandwidth-policy handler. With renegotiation the stream is also queued for
        /// StartRtpTransportForCachedNewStreams.
        /// </summary>
        private void RegisterStreams(Stream[] streams, bool renegotiation)
        {
            if (streams == null)
            {
                return;
            }
            // Indices continue from the streams already registered. With two registered, a batch
            // of one gets index 2.
            int index = this._Streams.Count;

            foreach (Stream stream in streams)
            {
                if(stream == null)
                {
                    throw new Exception("Cannot initialize a connection with a null stream.");
                }
                else if (stream.ConnectionId != null)
                {
                    throw new Exception(String.Format("Stream ({0}) is already associated with another connection.", stream.Type.ToString().ToLower()));
                }
                stream.Index = index++;
                stream.LocalIceParameters = this.LocalIceParameters;
                stream.ConnectionId = this.Id;
                stream.StateLock = this.ConnectionLock;

                if (stream.Type == StreamType.Audio)
                {
                    AudioStream audioStream = (AudioStream)stream;

                    // Removed, then added, so registering the same stream again leaves a single
                    // subscription.
                    audioStream.OnBandwidthAdaptationPolicyChange -= this.ProcessBandwidthAdaptationPolicyChanged;
                    audioStream.OnBandwidthAdaptationPolicyChange += this.ProcessBandwidthAdaptationPolicyChanged;
                }
                else if (stream.Type == StreamType.Video)
                {
                    VideoStream videoStream = (VideoStream)stream;

                    videoStream.OnBandwidthAdaptationPolicyChange -= this.ProcessBandwidthAdaptationPolicyChanged;
                    videoStream.OnBandwidthAdaptationPolicyChange += this.ProcessBandwidthAdaptationPolicyChanged;
                }

                stream.BundlePolicy = this.BundlePolicy;
                stream.IcePolicy = this.IcePolicy;
                this.RegisterStreamWithSessionDescriptionManager(stream);

                if (renegotiation)
                {
                    this._CachedNewStreams.Add(stream);
                }
            }
            // Streams join the collection only after every stream in the batch passed the checks
            // above.
            this._Streams.AddMany(streams);
            {
                // Data streams in this batch get the one canonical name shared across the
                // connection.
                String connectionCanonicalName = this.GetConnectionWideCanonicalName();
                foreach (Stream stream in streams)
                {
                    if (stream.Type == StreamType.Application)
                    {
                        ((DataStream)stream).SetCanonicalName(connectionCanonicalName);
                    }
                }
                this.UpdateMidPolicies();
            }
        }

        /// <summary>
        /// Returns the RTP core of the first non-bundled stream, or null when every stream is
        /// bundled or there are none.
        /// </summary>
        private CoreTransport FindExistingCoreTransportForBundling()
        {
            foreach (var stream in this._Streams.Values)
            {
                if (!stream.Bundled)
                {
                    return stream.CoreTransportRtp;
                }
            }
            return null;
        }

        /// <summary>
        /// Reverses RegisterStreams for streams removed by the remote peer. Unsubscribes the
        /// bandwidth, media-transport and listener handlers, and drops both id mappings of the RTP
        /// transport and its listener. Removes the stream from the session description manager and
        /// from the collection. Elements that are not Stream fail the foreach cast.
        /// </summary>
        private void UnregisterStreams(object[] streams)
        {
            if(streams == null)
            {
                return;
            }

            foreach (Stream stream in streams)
            {
                if (stream == null)
                {
                    throw new Exception("Cannot remove a null stream.");
                }
                else if (stream.Type == StreamType.Audio)
                {
                    AudioStream audioStream = (AudioStream)stream;
                    audioStream.OnBandwidthAdaptationPolicyChange -= this.ProcessBandwidthAdaptationPolicyChanged;

                    this._StreamForAudioTransport.Remove(audioStream.RtpTransport.Id);
                    this._StreamForAudioTransport.Remove(audioStream.RtpTransport.Listener.Id);
                    VALMEBEX.IceLink.Rtp.Transport<AudioFrame, AudioBuffer, AudioBufferCollection, AudioFormat, AudioFormatCollection> rtpTransport = audioStream.RtpTransport;
                    if (rtpTransport != null)
                    {
                        rtpTransport.OnStateChange -= this.ProcessMediaTransportStateChange;
                        VALMEBEX.IceLink.Rtp.Listener rtpListener = rtpTransport.Listener;
                        if (rtpListener != null)
                        {
                            rtpListener.OnStateChange -= this.ProcessRtpListenerStateChange;
                        }
                    }
                }
                else if (stream.Type == StreamType.Video)
                {
                    VideoStream videoStream = (VideoStream)stream;
                    videoStream.OnBandwidthAdaptationPolicyChange -= this.ProcessBandwidthAdaptationPolicyChanged;

                    this._StreamForVideoTransport.Remove(videoStream.RtpTransport.Id);
                    this._StreamForVideoTransport.Remove(videoStream.RtpTransport.Listener.Id);
                    VALMEBEX.IceLink.Rtp.Transport<VideoFrame, VideoBuffer, VideoBufferCollection, VideoFormat, VideoFormatCollection> rtpTransport = videoStream.RtpTransport;
                    if (rtpTransport != null)
                    {
                        rtpTransport.OnStateChange -= this.ProcessMediaTransportStateChange;
                        VALMEBEX.IceLink.Rtp.Listener rtpListener = rtpTransport.Listener;
                        if (rtpListener != null)
                        {
                            rtpListener.OnStateChange -= this.ProcessRtpListenerStateChange;
                        }
                    }
                }
                this.UnregisterStreamWithSessionDescriptionManager(stream);
                this._Streams.Remove(stream);
            }
        }

        /// <summary>
        /// Thin wrapper used by both the local-offer and the remote-offer paths.
        /// </summary>
        private bool PrepareTransports(BundleGroup[] bundleGroups)
        {
            return this.InitialiseInternalTransports(bundleGroups);
        }

        /// <summary>
        /// Pushes the new bundle policy to every stream, then re-applies mid policies, since those
        /// depend on whether bundling is disabled.
        /// </summary>
        protected internal override void UpdateBundlePolicy(BundlePolicy policy)
        {
            base.UpdateBundlePolicy(policy);
            foreach (Stream stream in this.Streams)
            {
                stream.BundlePolicy = policy;
            }
            this.UpdateMidPolicies();
        }

        #region Multiplex

        /// <summary>
        /// Gets or sets the RTP and RTCP multiplex policy.
        /// </summary>
        public MultiplexPolicy MultiplexPolicy { get; set; }

        #endregion

        #region Dictionary Helper Functions

        /// <summary>
        /// Adds value to the key's list, creating the list when absent. A value already present is
        /// not added again.
        /// </summary>
        private void AddToDictionaryList<T>(Dictionary<String, List<T>> dictionary, String key, T value)
        {
            List<T> existingList = null;
            if (!dictionary.TryGetValue(key, out existingList))
            {
                existingList = new List<T>();
            }
            if (!existingList.Contains(value))
            {
                existingList.Add(value);
            }
            // Written back in every case, which inserts a newly created list.
            dictionary[key] = existingList;
        }

        /// <summary>
        /// Removes value from the key's list under ConnectionLock, and removes the key when its
        /// list is null or becomes empty.
        /// </summary>
        private void RemoveFromDictionaryList<T>(Dictionary<String, List<T>> dictionary, String key, T value)
        {
            lock(this.ConnectionLock)
            {
                List<T> existingList = null;
                if (dictionary.TryGetValue(key, out existingList))
                {
                    if (existingList != null)
                    {
                        existingList.Remove(value);
                    }
                    if (existingList == null || existingList.Count == 0)
                    {
                        dictionary.Remove(key);
                    }
                }
            }
        }

        #endregion

        #region Build/Open Functions

        /// <summary>
        /// Connects a media stream to its cores and creates its RTP transport and listener. RTCP
        /// uses the RTCP core's ICE transport when there is one, otherwise the RTP one. Test hooks
        /// and clock overrides are copied in, both the transport id and the listener id are mapped
        /// to the stream, and handlers are attached. With a mid, the listener is registered under
        /// that mid on the bundle transports of the RTP, RTCP and bundle cores.
        /// </summary>
        private Error BuildMediaStream(Stream stream, CoreTransport rtpCoreTransport, CoreTransport rtcpCoreTransport, CoreTransport bundledCoreTransport)
        {
            lock (this.ConnectionLock)
            {
                // Mappings are set up first; on error nothing else is built and the error is
                // returned.
                Error error = this.AssignCoreTransportsToStream(stream, rtpCoreTransport, rtcpCoreTransport, bundledCoreTransport);
                VALMEBEX.IceLink.Ice.Transport rtcpIceTransport = (rtcpCoreTransport == null) ? rtpCoreTransport.IceTransport : rtcpCoreTransport.IceTransport;
                if (error == null)
                {
                    VALMEBEX.IceLink.Rtp.Listener listener = null;
                    if (stream is VideoStream)
                    {
                        VideoStream videoStream = (VideoStream)stream;
                        videoStream.RtpTransport = new VideoTransport(this.ConnectionLock, videoStream.NackConfig, videoStream.RedFecConfig, videoStream.JitterConfig, videoStream.DisableAutomaticReports, rtpCoreTransport.IceTransport, rtcpIceTransport, videoStream.OutputMaxInputBitrate);
                        videoStream.RtpTransport.LegacyReceiver = videoStream.LegacyReceiver;
                        videoStream.RtpTransport.TestRoundTripTime = this.TestRoundTripTime;
                        videoStream.RtpTransport.TestReceivedRtpBuffer = this.TestReceivedRtpBuffer;
                        videoStream.RtpTransport.TestSendingRtpBuffer = this.TestSendingRtpBuffer;
                        videoStream.RtpTransport.GetInboundRtpTransportSystemTimestamp = this.GetInboundRtpTransportSystemTimestamp;
                        videoStream.RtpTransport.GetInboundRtcpTransportSystemTimestamp = this.GetInboundRtcpTransportSystemTimestamp;
                        videoStream.RtpTransport.GetOutboundRtcpTransportSystemTimestamp = this.GetOutboundRtcpTransportSystemTimestamp;
                        listener = new Rtp.Listener(this.ConnectionLock, (VideoTransport)videoStream.RtpTransport);
                        videoStream.RtpTransport.Listener = listener;

                        // Dictionary.Add throws if either id is already mapped.
                        this._StreamForVideoTransport.Add(videoStream.RtpTransport.Id, videoStream);
                        this._StreamForVideoTransport.Add(videoStream.RtpTransport.Listener.Id, videoStream);

                        videoStream.RtpTransport.OnStateChange += this.ProcessMediaTransportStateChange;
                        videoStream.RtpTransport.Listener.OnStateChange += this.ProcessRtpListenerStateChange;
                    }
                    else if (stream is AudioStream)
                    {
                        AudioStream audioStream = (AudioStream)stream;
                        audioStream.RtpTransport = new AudioTransport(this.ConnectionLock, audioStream.NackConfig, audioStream.RedFecConfig, audioStream.JitterConfig, audioStream.DisableAutomaticReports, rtpCoreTransport.IceTransport, rtcpIceTransport, audioStream.OutputMaxInputBitrate);
                        audioStream.RtpTransport.LegacyReceiver = audioStream.LegacyReceiver;
                        audioStream.RtpTransport.TestRoundTripTime = this.TestRoundTripTime;
                        audioStream.RtpTransport.TestReceivedRtpBuffer = this.TestReceivedRtpBuffer;
                        audioStream.RtpTransport.TestSendingRtpBuffer = this.TestSendingRtpBuffer;
                        audioStream.RtpTransport.GetInboundRtpTransportSystemTimestamp = this.GetInboundRtpTransportSystemTimestamp;
                        audioStream.RtpTransport.GetInboundRtcpTransportSystemTimestamp = this.GetInboundRtcpTransportSystemTimestamp;
                        audioStream.RtpTransport.GetOutboundRtcpTransportSystemTimestamp = this.GetOutboundRtcpTransportSystemTimestamp;
                        listener = new Rtp.Listener(this.ConnectionLock, (AudioTransport)audioStream.RtpTransport);
                        audioStream.RtpTransport.Listener = listener;

                        this._StreamForAudioTransport.Add(audioStream.RtpTransport.Id, audioStream);
                        this._StreamForAudioTransport.Add(audioStream.RtpTransport.Listener.Id, audioStream);

                        audioStream.RtpTransport.OnStateChange += this.ProcessMediaTransportStateChange;
                        audioStream.RtpTransport.Listener.OnStateChange += this.ProcessRtpListenerStateChange;
                    }

                    // Without a mid, the listener is not registered with any bundle transport.
                    String mid = stream.MediaStreamIdentification;
                    if (mid != null)
                    {
                        rtpCoreTransport.BundleTransport.AddRtpListener(listener, mid);
                        if (rtcpCoreTransport != null)
                        {
                            rtcpCoreTransport.BundleTransport.AddRtpListener(listener, mid);
                        }
                        if (bundledCoreTransport != null)
                        {
                            bundledCoreTransport.BundleTransport.AddRtpListener(listener, mid);
                        }
                    }

                    return null;
                }
                else
                {
                    return error;
                }
            }
        }

        private Error BuildStreamTransports(BundleGroup[] bundleGroups)
        {
            lock (this.ConnectionLock)
            {
                return this.DoBuildStreamTransports(bundleGroups);
            }
        }

        /// <summary>
        /// Finds the bundle group that lists the mid. Returns the group index, plus true when the
        /// mid is not the group's first entry. Returns null when no group lists it. For groups [a,
        /// v] and [d]: v gives (0, true), d gives (1, false), x gives null.
        /// </summary>
        internal static Pair<int, bool> FindCoreTransportIndex(BundleGroup[] groups, String findMid)
        {
            for (int i = 0; i < groups.Length; i++)
            {
                BundleGroup group = groups[i];
                for (int j = 0; j < group.MediaStreamIdentifiers.Length; j++)
                {
                    if (group.MediaStreamIdentifiers[j] == findMid)
                    {
                        return new Pair<int, bool>(i, j != 0);
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// Sets stream.Bundled from the bundle groups and returns the stream's group index. Returns
        /// index unchanged when there are no groups or no group lists the mid.
        /// </summary>
        internal static int UpdateBundledStateAndGetCoreTransportIndex(BundleGroup[] BundleGroups, int index, Stream stream)
        {
            if (BundleGroups != null)
            {
                Pair<int, bool> retvalue = Connection.FindCoreTransportIndex(BundleGroups, stream.MediaStreamIdentification);
                if (retvalue == null)
                {
                    return index;
                }
                else
                {
                    stream.Bundled = retvalue.Item2;
                    return retvalue.Item1;
                }
            }
            else
            {
                return index;
            }
        }

        /// <summary>
        /// Plans and builds every core transport, then attaches each stream. Cores are one under
        /// MaxBundle; otherwise one per stream, or one per bundle group when groups exist and
        /// bundling is allowed. Separate RTCP cores, one per media stream, are added only without
        /// multiplexing. With one audio, one video and one data stream, bundling Disabled and
        /// multiplexing not required, there are three primary cores and two RTCP cores, paired with
        /// primaries 0 and 1. Any exception becomes an invalid-architecture error.
        /// </summary>
        private Error DoBuildStreamTransports(BundleGroup[] bundleGroups)
        {
            try
            {
                Error error = null;
                int audioStreamsCount = 0;
                int videoStreamsCount = 0;
                int dataStreamsCount = 0;
                AudioStream[] audioStreams = this.GetStreamsByType<AudioStream>(IceLink.StreamType.Audio).ToArray();
                VideoStream[] videoStreams = this.GetStreamsByType<VideoStream>(IceLink.StreamType.Video).ToArray();
                DataStream[] dataStreams = this.GetStreamsByType<DataStream>(IceLink.StreamType.Application).ToArray();

                int primaryCoreTransportsCount = 0;
                int secondaryCoreTransportsCount = 0;
                CoreTransport[] primaryCoreTransports = null;
                CoreTransport[] secondaryCoreTransports = null;

                Boolean multiplex = false;

                if (this.BundlePolicy == BundlePolicy.Balanced)
                {
                    // The throw is caught below and returned as an invalid-architecture error.
                    throw new Exception("Balanced Bundle Policy is not supported.");
                }
                else if (this.BundlePolicy == BundlePolicy.MaxBundle)
                {
                    primaryCoreTransportsCount = 1;

                    // MaxBundle forces multiplexing and overwrites MultiplexPolicy.
                    this.MultiplexPolicy = MultiplexPolicy.Required;
                    multiplex = true;
                }
                else
                {
                    primaryCoreTransportsCount = audioStreams.Length + videoStreams.Length + dataStreams.Length;
                    multiplex = (this.MultiplexPolicy == MultiplexPolicy.Required);
                    if (bundleGroups != null && bundleGroups.Length > 0 && this.BundlePolicy != BundlePolicy.Disabled)
                    {
                        // With bundle groups present and bundling allowed, each group gets one
                        // core and RTP and RTCP are multiplexed whatever MultiplexPolicy says.
                        primaryCoreTransportsCount = bundleGroups.Length;
                        multiplex = true;
                    }
                }

                if (!multiplex)
                {
                    secondaryCoreTransportsCount = videoStreams.Length + audioStreams.Length;
                }

                primaryCoreTransports = new CoreTransport[primaryCoreTransportsCount];
                secondaryCoreTransports = new CoreTransport[secondaryCoreTransportsCount];

                Boolean useDtls = false;
                // If any stream uses DTLS, every core gets a DTLS transport.
                foreach (Stream registeredStream in this.Streams)
                {
                    useDtls = useDtls || registeredStream.UseDtls;
                }

                CoreTransport coreTransport = null;
                CoreTransport coreRtcpTransport = null;

                for (int i = 0; i < primaryCoreTransports.Length; i++)
                {
                    // Slot i receives an RTCP core only while i lies inside the secondary array.
                    // This flag is passed as BuildCoreTransport's multiplex argument, so true
                    // means no RTCP core.
                    bool isSecondaryTransport = i > secondaryCoreTransports.Length - 1;
                    error = this.BuildCoreTransport(null, null, out coreTransport, out coreRtcpTransport, isSecondaryTransport, useDtls, i);
                    if (error != null)
                    {
                        return error;
                    }

                    primaryCoreTransports[i] = coreTransport;
                    if (!isSecondaryTransport)
                    {
                        secondaryCoreTransports[i] = coreRtcpTransport;
                    }
                }

                Stream stream = null;
                {
                    int index = 0;
                    {
                        int coreTransportIndex = -1;
                        // Chooses, for each stream, the core slot (index) and the bundle core slot
                        // (coreTransportIndex). Disabled gives one core per stream.
                        // MaxCompatibility with groups, and MaxBundle, put every stream on core 0
                        // and mark as bundled each stream whose mid is not the first in group 0.
                        // MaxCompatibility without groups keeps one core per stream, with core 0
                        // as bundle target.
                        for (int i = 0; i < this.Streams.Length; i++)
                        {
                            stream = this.Streams[i];

                            if (this.BundlePolicy == BundlePolicy.Disabled ||
                                this.BundlePolicy == BundlePolicy.Balanced)
                            {
                                index = i;
                                coreTransportIndex = i;
                            }
                            else if (this.BundlePolicy == BundlePolicy.MaxCompatibility)
                            {
                                coreTransportIndex = 0;
                                if (bundleGroups != null && bundleGroups.Length > 0)
                                {
                                    var streamIdentifications = bundleGroups[0].MediaStreamIdentifiers;
                                    // The first mid of group 0 keeps the core as its own; every
                                    // other stream is marked bundled onto it.
                                    if (stream.MediaStreamIdentification != streamIdentifications[0])
                                    {
                                        stream.Bundled = true;
                                    }
                                    index = 0;
                                }
                                else
                                {
                                    index = i;
                                }
                            }
                            else if (this.BundlePolicy == BundlePolicy.MaxBundle)
                            {
                                coreTransportIndex = 0;
                                if (bundleGroups != null)
                                {
                                    var streamIdentifications = bundleGroups[0].MediaStreamIdentifiers;
                                    if (stream.MediaStreamIdentification != streamIdentifications[0])
                                    {
                                        stream.Bundled = true;
                                    }
                                }
                            }

                            CoreTransport targetCoreTransport = primaryCoreTransports[index];
                            // The RTCP core comes from the same slot when the secondary array
                            // reaches it; otherwise there is none.
                            CoreTransport secondaryCoreTransport = index < secondaryCoreTransports.Length ? secondaryCoreTransports[index] : null;
                            if (stream.Type == IceLink.StreamType.Audio || stream.Type == IceLink.StreamType.Video)
                            {
                                // Media gets its slot's core, the slot's RTCP core if any, and the
                                // bundle core.
                                error = this.BuildMediaStream(stream, targetCoreTransport, secondaryCoreTransport, primaryCoreTransports[coreTransportIndex]);
                            }
                            else if (stream.Type == IceLink.StreamType.Application)
                            {
                                error = this.BuildDataStream((DataStream)stream, targetCoreTransport, primaryCoreTransports[coreTransportIndex]);
                            }

                            if (stream.EncryptionPolicy != EncryptionPolicy.Disabled)
                            {
                                // Local DTLS parameters combine role Auto, the fingerprints of the
                                // local certificates and the preferred role. Streams with
                                // encryption disabled get none, and this is done before the error
                                // check below.
                                stream.LocalDtlsParameters = new DtlsParameters(DtlsRole.Auto, this.LocalDtlsFingerprints, this.PreferredDtlsRole);
                            }

                            if (error != null)
                            {
                                return error;
                            }

                            // Runs only for a stream that built without error.
                            stream.AssignLocalParametersToCoreTransports();
                        }
                        return null;
                    }
                }
            }
            catch (Exception ex)
            {
                return new Error(ErrorCode.ConnectionInvalidArchitecture, ex);
            }
        }

        /// <summary>
        /// Subscribes a newly announced channel's state changes once, removing an earlier
        /// subscription first.
        /// </summary>
        private void ProcessOnNewDataChannel(DataChannel channel)
        {
            lock (this.ConnectionLock)
            {
                channel.OnStateChange -= this.ProcessReliableDataChannelStateChange;
                channel.OnStateChange += this.ProcessReliableDataChannelStateChange;
            }
        }

        /// <summary>
        /// Re-checks overall readiness when an SCTP transport reaches Connected.
        /// </summary>
        private void ProcessSctpTransportStateTransitionsAsTopTransport(SctpTransport transport)
        {
            if (transport.State == SctpState.Connected)
            {
                this.ProcessTopTransportConnected();
            }
        }

        /// <summary>
        /// Builds a data stream's SCTP transport over the bundle transports of the individual and
        /// bundled cores, then a reliable transport over SCTP carrying the stream's channels. Fails
        /// with an internal error when either core lacks a bundle transport, or when the stream
        /// declares no channels.
        /// </summary>
        private Error BuildDataStream(DataStream stream, CoreTransport individualCoreTransport, CoreTransport bundledCoreTransport)
        {
            lock (this.ConnectionLock)
            {
                Error error = this.AssignCoreTransportsToStream(stream, individualCoreTransport, null, bundledCoreTransport);
                if (error == null)
                {
                    // SCTP and Reliable transports must use distinct transport id's from any other Dtls transport used on any other stream.
                    // Sharing Dtls transport id's with other streams will cause the system to crash, because state changes of one component
                    // will be forwarded into some other component when transport id's contain only a one-to-one mapping.

                    String errorMessage = null;
                    ErrorCode errorCode = ErrorCode.ConnectionInternalError;
                    SctpTransport sctpTransport = null;
                    DataChannel[] innerChannels = null;
                    Reliable.Transport reliableTransport = null;
                    BundleTransport bundleTransport = individualCoreTransport.BundleTransport;
                    BundleTransport bundledBundleTransport = bundledCoreTransport.BundleTransport;
                    if (bundleTransport == null || bundledBundleTransport == null)
                    {
                        errorMessage = "Core not prepared prior to building data stream architecture. No Bundle Transport present.";
                    }
                    else
                    {
                        sctpTransport = new SctpTransport(this.ConnectionLock, this._Scheduler, bundleTransport, bundledBundleTransport, 65535, 65535, 5000);

                        // The SCTP transport is stored on the stream, mapped, and subscribed
                        // before the channel check decides whether to fail.
                        stream.SctpTransport = sctpTransport;

                        innerChannels = stream.Channels;
						if (innerChannels == null || innerChannels.Length == 0)
						{
							errorMessage = "Prior to building data stream architecture, data stream must have data channels declared.";
						}

                        this._StreamForSctpTransport.Add(sctpTransport.Id, stream);
                        sctpTransport.OnStateChange -= this.ProcessSctpTransportStateChange;
                        sctpTransport.OnStateChange += this.ProcessSctpTransportStateChange;
                    }

                    if (errorMessage != null)
                    {
                        error = new Error(errorCode, new Exception(errorMessage));
                        // No reliable transport exists yet at this point, so the id passed is
                        // null.
                        this.ShutdownOnFailure(error, TransportType.ReliableDataTransport, (reliableTransport == null) ? null : reliableTransport.Id);
                        return error;
                    }

                    // Each public channel contributes its inner reliable channel in the same order
                    // and gets one state handler.
                    Reliable.Channel[] channels = new Reliable.Channel[innerChannels.Length];
                    for (int i = 0; i < channels.Length; i++)
                    {
                        channels[i] = innerChannels[i].InnerDataChannel;
                        innerChannels[i].OnStateChange -= this.ProcessReliableDataChannelStateChange;
                        innerChannels[i].OnStateChange += this.ProcessReliableDataChannelStateChange;
                    }

                    bool legacyChannelMatching = false;
                    legacyChannelMatching = stream.LegacyChannelMatching;

                    // Channel matching mode is taken from the stream.
                    reliableTransport = new VALMEBEX.IceLink.Reliable.Transport(this.ConnectionLock, sctpTransport, channels, legacyChannelMatching);

                    stream.ReliableDataTransport = reliableTransport;
                    this._StreamForReliableDataTransport.Add(reliableTransport.Id, stream);
                    reliableTransport.OnStateChange -= this.ProcessReliableDataTransportStateChange;
                    reliableTransport.OnStateChange += this.ProcessReliableDataTransportStateChange;

                    return null;
                }
                else
                {
                    return error;
                }
            }
        }

        private Error AssignCoreTransportsToStream(Stream stream, CoreTransport rtpCoreTransport, CoreTransport rtcpCoreTransport, CoreTransport bundledCoreTransport)
        {
            lock (this.ConnectionLock)
            {
                return DoAssignCoreTransportsToStream(stream, rtpCoreTransport, rtcpCoreTransport, bundledCoreTransport);
            }
        }

        /// <summary>
        /// Records which cores a stream uses and mirrors that in the reverse maps. The stream is
        /// listed under its RTP ICE transport, a different bundle ICE transport, and a present RTCP
        /// ICE transport. With DTLS it is also listed under the matching DTLS transports, whose
        /// encryption modes are set from the stream. Any exception is logged, shuts the connection
        /// down and is returned.
        /// </summary>
        private Error DoAssignCoreTransportsToStream(Stream stream, CoreTransport rtpCoreTransport, CoreTransport rtcpCoreTransport, CoreTransport bundledCoreTransport)
        {
            try
            {
                // For readability DO NOT reuse transport componenets between streams unless there is a reason to. Doing so will increase the difficulty of
                // debugging common connection problems.
                stream.BundleCoreTransport = bundledCoreTransport;
                stream.CoreTransportRtp = rtpCoreTransport;
                String id = rtpCoreTransport.IceTransport.Id;
                this.AddToDictionaryList<Stream>(this._StreamsForIceTransport, id, stream);
                StreamType streamType = stream.Type;
                if (streamType == StreamType.Audio || stream.Type == StreamType.Video)
                {
                    String rtpstring = "RTP component ";
                    _log.Debug(String.Format("Assigned {3}IceTransport with ID {0} to {1} stream with ID {2}.", id, streamType == StreamType.Audio ? "Audio" : "Video", stream.Id, rtcpCoreTransport == null ? "" : rtpstring));
                }
                else if (streamType == StreamType.Application)
                {
                    _log.Debug(String.Format("Assigned IceTransport with ID {0} to a {1} stream with ID {2}.", id, "Data", stream.Id));
                }

                // A bundle core with the same ICE transport as the RTP core is not listed a second
                // time.
                String bundledId = bundledCoreTransport == null ? null : bundledCoreTransport.IceTransport.Id;
                if (bundledId != null && id != bundledId)
                {
                    this.AddToDictionaryList<Stream>(this._StreamsForIceTransport, bundledId, stream);
                    if (streamType == StreamType.Audio || stream.Type == StreamType.Video)
                    {
                        String withrtcpstring = "RTP and RTCP components";
                        _log.Debug(String.Format("If stream bundling is negotiated, {1} stream with ID {2} will use {3}IceTransport with ID {0}.", bundledId, streamType == StreamType.Audio ? "Audio" : "Video", stream.Id, rtcpCoreTransport == null ? "" : withrtcpstring));
                    }
                    else if (streamType == StreamType.Application)
                    {
                        _log.Debug(String.Format("If stream bundling is negotiated, {1} stream with ID {2} will use IceTransport with ID {0}.", bundledId, "Data", stream.Id));
                    }
                }

                if (stream.UseDtls)
                {
                    this.AddToDictionaryList<Stream>(this._StreamsForDtlsTransport, rtpCoreTransport.DtlsTransport.Id, stream);
                    String bundledDtlsId = bundledCoreTransport == null ? null : bundledCoreTransport.DtlsTransport.Id;
                    if (bundledDtlsId != null && rtpCoreTransport.DtlsTransport.Id != bundledDtlsId)
                    {
                        this.AddToDictionaryList<Stream>(this._StreamsForDtlsTransport, bundledDtlsId, stream);
                    }

                    VALMEBEX.IceLink.Dtls.Transport dtlsTransport = rtpCoreTransport.DtlsTransport;
                    if (dtlsTransport != null)
                    {
                        dtlsTransport.EncryptionModes = stream.EncryptionModes;
                    }
                }

                if (rtcpCoreTransport != null)
                {
                    id = rtcpCoreTransport.IceTransport.Id;
                    if (streamType == StreamType.Audio || stream.Type == StreamType.Video)
                    {
                        _log.Debug(String.Format("Assigned RTCP component IceTransport with ID {0} to {1} stream with ID {2}.", id, streamType == StreamType.Audio ? "Audio" : "Video", stream.Id));
                    }
                    // Only set when there is an RTCP core, so an earlier value stays when none is
                    // passed.
                    stream.CoreTransportRtcp = rtcpCoreTransport;

                    this.AddToDictionaryList<Stream>(this._StreamsForIceTransport, id, stream);
                    if (stream.UseDtls)
                    {
                        this.AddToDictionaryList<Stream>(this._StreamsForDtlsTransport, rtcpCoreTransport.DtlsTransport.Id, stream);

                        VALMEBEX.IceLink.Dtls.Transport dtlsTransport = rtcpCoreTransport.DtlsTransport;
                        if (dtlsTransport != null)
                        {
                            dtlsTransport.EncryptionModes = stream.EncryptionModes;
                        }
                    }
                }
                return null;
            }
            catch (Exception ex)
            {
                String message = String.Format("Could not assign core transport for stream {0}.", stream.Id);
                _log.Error(message, ex);
                Error error = new Error(ErrorCode.ConnectionInternalError, ex);
                error.Exception = ex;
                this.ShutdownOnFailure(error, TransportType.Unset, null);
                return error;
            }
        }

        /// <summary>
        /// Serialises core construction under ConnectionLock.
        /// </summary>
        private Error BuildCoreTransport(Ice.Gatherer rtpGatherer, Ice.Gatherer rtcpGatherer, out CoreTransport core, out CoreTransport coreRtcp, Boolean multiplex, Boolean useDtls, int streamIndex)
        {
            lock (this.ConnectionLock)
            {
                return this.DoBuildCoreTransport(rtpGatherer, rtcpGatherer, out core, out coreRtcp, multiplex, useDtls, streamIndex);
            }
        }

        /// <summary>
        /// Builds one core transport, plus a complementary RTCP core when multiplex is false. The
        /// only call in this class passes null gatherers, so a gatherer with per-slot options, an
        /// ICE transport, a bundle transport and, with useDtls, a DTLS transport are created each
        /// time. The cores are then registered in the gatherer, ICE and DTLS maps with handlers
        /// attached once, and added to the primary and secondary lists. On any exception those maps
        /// and lists are cleared and an internal error is returned.
        /// </summary>
        private Error DoBuildCoreTransport(Ice.Gatherer rtpGatherer, Ice.Gatherer rtcpGatherer, out CoreTransport core, out CoreTransport coreRtcp, Boolean multiplex, Boolean useDtls, int streamIndex)
        {
            try
            {
                core = null;
                coreRtcp = null;
                if (rtpGatherer == null)
                {
                    Ice.Gatherer gatherer = new Ice.Gatherer(this.ConnectionLock, this._Scheduler, this.CreateIceGatherOptions(streamIndex), this.LocalIceParameters);
                    {
                        Ice.GatherOptions options = gatherer.Options;
                        IceServer[] servers = options.Servers;
                        IceGatherPolicy policy = options.Policy;
                        String serverString = "";
                        String serverUrl = "";
                        if (servers == null || servers.Length == 0)
                        {
                            serverString = "no stun or turn servers";
                        }
                        else
                        {
                            String[] urls = new String[servers.Length];
                            for (int i = 0; i < servers.Length; i++)
                            {
                                serverUrl = servers[i].Url;
                                urls[i] = serverUrl == null ? "" : serverUrl;
                            }
                            // With two servers with URLs u1 and u2 it logs servers: u1, u2; a null
                            // URL prints as empty.
                            serverString = (urls.Length == 1 ? "server: " : "servers: ") + String.Join(", ", urls);
                        }
                        // Any policy other than NoHost or All is logged as relay only.
                        String policyString = policy == IceGatherPolicy.NoHost ? "No host" : policy == IceGatherPolicy.All ? "All" : "Relay only";
                        _log.Debug(String.Format("Prepared Gatherer {0} with gather policy {1} and {2}.", gatherer.Id, policyString, serverString));
                    }

                    // Each ICE transport carries the connection's ICE policy as it stands now.
                    VALMEBEX.IceLink.Ice.Transport transport = new VALMEBEX.IceLink.Ice.Transport(this.ConnectionLock, this.Id, this._Scheduler, this.IceTransportOptions) { IcePolicy = this.IcePolicy };
                    BundleTransport bundleTransport = new BundleTransport(transport, null);
                    this._BundleTransports.Add(bundleTransport.Id, bundleTransport);

                    if (useDtls)
                    {
                        VALMEBEX.IceLink.Dtls.Transport dtlsTransport = new VALMEBEX.IceLink.Dtls.Transport(this.ConnectionLock, this.Id, transport, this.LocalDtlsCertificates, this._CipherSuites, this._DtlsServerMinVersion, this._DtlsServerMaxVersion, this._DtlsClientVersion, this._PreferredDtlsRole);
                        bundleTransport.DtlsTransport = dtlsTransport;
                        core = new CoreTransport(this.ConnectionLock, this.Id, this._Scheduler, gatherer, transport, dtlsTransport, bundleTransport);
                    }
                    else
                    {
                        core = new CoreTransport(this.ConnectionLock, this.Id, this._Scheduler, gatherer, transport, null, bundleTransport);
                    }

                    // Indexer assignment replaces an earlier gatherer with the same id instead of
                    // throwing.
                    this._Gatherers[core.Gatherer.Id] = core.Gatherer;
                    core.Gatherer.OnStateChange -= this.ProcessGathererStateChange;
                    core.Gatherer.OnStateChange += this.ProcessGathererStateChange;

                    core.Gatherer.OnLocalCandidate -= this.ProcessNewLocalCandidate;
                    core.Gatherer.OnLocalCandidate += this.ProcessNewLocalCandidate;

                    // multiplex false adds a second, complementary core for RTCP, with its own
                    // DTLS transport when DTLS is used.
                    if (!multiplex)
                    {
                        if (useDtls)
                        {
                            coreRtcp = core.CreateComplementaryCoreTransport(this.LocalDtlsCertificates, this._CipherSuites, this._DtlsServerMinVersion, this._DtlsServerMaxVersion, this._DtlsClientVersion, this._PreferredDtlsRole);
                        }
                        else
                        {
                            coreRtcp = core.CreateComplementaryCoreTransport();
                        }

                        this._Gatherers[coreRtcp.Gatherer.Id] = coreRtcp.Gatherer;
                        coreRtcp.Gatherer.OnStateChange -= this.ProcessGathererStateChange;
                        coreRtcp.Gatherer.OnStateChange += this.ProcessGathererStateChange;

                        coreRtcp.Gatherer.OnLocalCandidate -= this.ProcessNewLocalCandidate;
                        coreRtcp.Gatherer.OnLocalCandidate += this.ProcessNewLocalCandidate;
                    }
                }

                this.AddToDictionaryList<CoreTransport>(this._CoreTransportsForGatherer, core.Gatherer.Id, core);
                this._IceTransports[core.IceTransport.Id] = core.IceTransport;
                this._CoreTransportForIceTransport[core.IceTransport.Id] = core;

                // Removing before adding keeps one subscription even if the same core is
                // registered again.
                core.IceTransport.OnStateChange -= this.ProcessIceTransportStateChange;
                core.IceTransport.OnStateChange += this.ProcessIceTransportStateChange;
                core.IceTransport.OnActiveCandidatePairChange -= this.ProcessActiveCandidatePairChange;
                core.IceTransport.OnActiveCandidatePairChange += this.ProcessActiveCandidatePairChange;

                if (useDtls)
                {
                    this._DtlsTransports[core.DtlsTransport.Id] = core.DtlsTransport;
                    this._CoreTransportForDtlsTransport[core.DtlsTransport.Id] = core;

                    core.DtlsTransport.OnStateChange -= this.ProcessDtlsTransportStateChange;
                    core.DtlsTransport.OnStateChange += this.ProcessDtlsTransportStateChange;
                }

                this._PrimaryCoreTransports.Add(core);

                if (coreRtcp != null)
                {
                    this.AddToDictionaryList<CoreTransport>(this._CoreTransportsForGatherer, coreRtcp.Gatherer.Id, coreRtcp);
                    this._IceTransports[coreRtcp.IceTransport.Id] = coreRtcp.IceTransport;
                    this._CoreTransportForIceTransport[coreRtcp.IceTransport.Id] = coreRtcp;

                    coreRtcp.IceTransport.OnStateChange -= this.ProcessIceTransportStateChange;
                    coreRtcp.IceTransport.OnStateChange += this.ProcessIceTransportStateChange;
                    coreRtcp.IceTransport.OnActiveCandidatePairChange -= this.ProcessActiveCandidatePairChange;
                    coreRtcp.IceTransport.OnActiveCandidatePairChange += this.ProcessActiveCandidatePairChange;

                    if (useDtls)
                    {
                        this._DtlsTransports[coreRtcp.DtlsTransport.Id] = coreRtcp.DtlsTransport;
                        this._CoreTransportForDtlsTransport[coreRtcp.DtlsTransport.Id] = coreRtcp;

                        coreRtcp.DtlsTransport.OnStateChange -= this.ProcessDtlsTransportStateChange;
                        coreRtcp.DtlsTransport.OnStateChange += this.ProcessDtlsTransportStateChange;
                    }

                    this._SecondaryCoreTransports.Add(coreRtcp);
                }
                return null;
            }
            catch (Exception ex)
            {
                core = null;
                coreRtcp = null;
                // Clears the gatherer, core and transport maps and lists, so no partly built core
                // is left registered in them.
                this._Gatherers.Clear();
                this._PrimaryCoreTransports.Clear();
                this._SecondaryCoreTransports.Clear();
                this._CoreTransportForIceTransport.Clear();
                this._CoreTransportForDtlsTransport.Clear();
                this._DtlsTransports.Clear();
                this._IceTransports.Clear();
                String message = String.Format("Could not build core transport for connection {0}.", this.Id);
                _log.Error(message, ex);
                Error error = new Error(ErrorCode.ConnectionInternalError, ex);
                error.Exception = ex;
                return error;
            }
        }

        /// <summary>
        /// Subscribed on every ICE transport; does nothing.
        /// </summary>
        private void ProcessActiveCandidatePairChange(Ice.Transport transport, Ice.CandidatePair p)
        {
        }

        /// <summary>
        /// Starts one core's gatherer. A missing gatherer, or a Start that throws, becomes an Error
        /// instead of an exception.
        /// </summary>
        private Error CommenceGathering(CoreTransport coreTransport)
        {
            lock (this.ConnectionLock)
            {
                Ice.Gatherer gatherer = coreTransport.Gatherer;
                if (gatherer == null)
                {
                    String message = "Core transport not prepared prior to commencing to gather.";
                    return new Error(ErrorCode.ConnectionInternalError, new Exception(message));
                }
                try
                {
                    gatherer.Start();
                }
                catch (Exception ex)
                {
                    return new Error(ErrorCode.ConnectionTransportStartError, ex);
                }
                return null;
            }
        }

        /// <summary>
        /// Starts ICE on one core. Requires a gatherer, an ICE transport and at least one mapped
        /// stream. Without DTLS, IceRole is taken from the non-bundled streams, the last one
        /// winning, and any stream that wants DTLS is an error. Remote ICE parameters come from the
        /// first mapped stream. InitialiseDtls runs before ICE starts, so a server-role DTLS
        /// transport is started first. Returns null on success.
        /// </summary>
        private Error StartStreamCore(CoreTransport coreTransport)
        {
            lock (this.ConnectionLock)
            {
                // outputs
                String error = null;
                Error connectionError = null;

                // core
                Ice.Gatherer gatherer = coreTransport.Gatherer;
                Ice.Transport iceTransport = coreTransport.IceTransport;
                Dtls.Transport dtlsTransport = coreTransport.DtlsTransport;
                Boolean useDtls = dtlsTransport != null;
                List<Stream> streams = null;

                if (gatherer == null || iceTransport == null)
                {
                    error = "Core transport not prepared prior to starting internal stream transports.";
                    connectionError = new Error(ErrorCode.ConnectionInternalError, new Exception(error));
                }
                else if (!this._StreamsForIceTransport.TryGetValue(iceTransport.Id, out streams) ||
                    streams.Count < 1)
                {
                    error = String.Format("Core transport {0} cannot start because there are no streams associated with core transport.", coreTransport.Id);
                    connectionError = new Error(ErrorCode.ConnectionInternalError, new Exception(error));
                }
                else
                {
                    if (dtlsTransport == null)
                    {
                        Boolean useDtlsTransports = false;
                        foreach (Stream stream in streams)
                        {
                            if (!stream.Bundled)
                            {
                                this.IceRole = stream.IceRole;
                            }
                            if (stream.UseDtls)
                            {
                                useDtlsTransports = true;
                            }
                        }
                        if (useDtlsTransports)
                        {
                            error = "Core transport not prepared prior to starting internal stream transports. Dtls transport is missing.";
                            connectionError = new Error(ErrorCode.ConnectionInternalError, new Exception(error));
                            return connectionError;
                        }
                    }

                    IceParameters remoteIceParameters = streams[0].RemoteIceParameters;
                    if (remoteIceParameters == null)
                    {
                        error = String.Format("Core transport cannot start because RemoteIceParameters for this connection are not set.");
                        connectionError = new Error(ErrorCode.ConnectionInternalError, new Exception(error));
                    }
                    else
                    {
                        this.InitialiseDtls(coreTransport.IceTransport);
                        try
                        {
                            // Uses the shared gatherer, the connection-wide role and the
                            // tie-breaker drawn in Initialize.
                            coreTransport.IceTransport.Start(gatherer, remoteIceParameters, this.IceRole, this._IceTieBreaker);

                        }
                        catch (Exception ex)
                        {
                            connectionError = new Error(ErrorCode.ConnectionTransportStartError, ex);
                        }
                    }
                }
                return connectionError;
            }
        }

        /// <summary>
        /// Tears one core down from the top. Drops its ICE stream mapping, stops and forgets its
        /// bundle transport, then stops DTLS, or ICE when there is no DTLS. When Stop returns
        /// false, the matching down handler is called here directly instead of waiting for a state
        /// change.
        /// </summary>
        private void StopStreamCore(CoreTransport coreTransport)
        {
            try
            {
                BundleTransport bundleTransport = coreTransport.BundleTransport;
                Ice.Transport iceTransport = coreTransport.IceTransport;
                Dtls.Transport dtlsTransport = coreTransport.DtlsTransport;

                this._StreamsForIceTransport.Remove(iceTransport.Id);
                if (bundleTransport != null)
                {
                    bundleTransport.Stop();
                    this._BundleTransports.Remove(bundleTransport.Id);
                }
                if (dtlsTransport != null)
                {
                    if (!dtlsTransport.Stop())
                    {
                        this.ProcessDtlsTransportDown(dtlsTransport);
                    }
                }
                else
                {
                    if (!iceTransport.Stop())
                    {
                        this.ProcessIceTransportDown(iceTransport);
                    }
                }
            }
            catch (Exception ex)
            {
                String message = String.Format("Could not shut down Dtls transport. Will attempt to shut down ICE transport.");
                _log.Error(message, ex);
                this.ShutdownOnFailure(new Error(ErrorCode.ConnectionInvalidArchitecture, ex), TransportType.Unset, null);
            }
        }

        /// <summary>
        /// Overrides the default socket implementation used for datagram sockets
        /// (UDP only). If omitted, the default VALMEBEX.IceLink socket implementation is
        /// used. Using this property, a custom implementation can be provided.
        /// </summary>
        public Function1<DatagramSocketCreateArgs, DatagramSocket> CreateDatagramSocket { get; set; }

        /// <summary>
        /// Overrides the default socket implementation used for stream sockets (TCP
        /// and TCP-SSL/TLS only). If omitted, the default VALMEBEX.IceLink socket
        /// implementation is used. Using this property, a custom implementation
        /// can be provided.
        /// </summary>
        public Function1<StreamSocketCreateArgs, StreamSocket> CreateStreamSocket { get; set; }

        /// <summary>
        /// Snapshots the current gathering settings and socket factories for one gatherer.
        /// StreamIndex is the core slot index from DoBuildStreamTransports.
        /// </summary>
        private VALMEBEX.IceLink.Ice.GatherOptions CreateIceGatherOptions(int streamIndex)
        {
            return new VALMEBEX.IceLink.Ice.GatherOptions(this.IceGatherPolicy, this.IceServers, this.IcePortRange, this.IceAddressTypes, this.StunRequestTimeout, this.TcpConnectTimeout, this.TurnAllocateRequestLimit, this.StunBindingRequestLimit)
            {
                StreamIndex = streamIndex,
                PublicIPAddresses = this.PublicIPAddresses,
                PrivateIPAddresses = this.PrivateIPAddresses,
                CreateDatagramSocket = this.CreateDatagramSocket,
                CreateStreamSocket = this.CreateStreamSocket
            };
        }

        /// <summary>
        /// Aggregate gathering state, computed by UpdateConnectionGatheringState.
        /// </summary>
        private IceGatheringState _GatheringState = IceGatheringState.New;
        /// <summary>
        /// Live gatherers by id. An entry leaves only when a gatherer disabled on purpose closes.
        /// </summary>
        private Dictionary<String, Ice.Gatherer> _Gatherers = new Dictionary<String, Ice.Gatherer>();

		/// <summary>
		/// Gets the gathering state.
		/// </summary>
		public override IceGatheringState GatheringState
		{
			get
			{
                return this._GatheringState;
			}
			protected set
			{
                // Read before taking the lock. The follow-up below runs outside the lock and only
                // when the value differs from that earlier read.
                IceGatheringState oldState = this._GatheringState;

                lock (this.ConnectionLock)
                {
                    if (this._GatheringState != value)
                    {
                        this._GatheringState = value;
                        this.RaiseGatheringStateChange(this);
                    }
                }

                if (oldState != value)
                {
                    // Complete finishes an offer or answer parked while gathering in non-trickle
                    // mode. Failed, Closing or Closed reject it instead. Any change clears both
                    // pending flags.
                    if (value == IceGatheringState.Complete)
                    {
                        if (this._PromiseToBeResolved != null)
                        {
                            SessionDescriptionRequirements sessionInfo = new SessionDescriptionRequirements(this.TieBreaker, this.TrickleIcePolicy, this.MultiplexPolicy, this.BundlePolicy);
                            if (this._CreateOffer)
                            {
                                this.CreateOffer(sessionInfo, this._PromiseToBeResolved);
                            }
                            else if (this._CreateAnswer)
                            {
                                this.CreateAnswer(sessionInfo, this._PromiseToBeResolved);
                            }
                            this._PromiseToBeResolved = null;
                        }
                    }
                    else if (value == IceGatheringState.Failed)
                    {
                        if (this._PromiseToBeResolved != null)
                        {
                            this._PromiseToBeResolved.Reject(new Exception("Gathering failed."));
                        }
                        this._PromiseToBeResolved = null;
                    }
                    else if (value == IceGatheringState.Closing || value == IceGatheringState.Closed)
                    {
                        if (this._PromiseToBeResolved != null)
                        {
                            this._PromiseToBeResolved.Reject(new Exception("Gathering could not be completed because gathering on this connection was shutdown."));
                        }
                        this._PromiseToBeResolved = null;
                    }
                    this._CreateOffer = false;
                    this._CreateAnswer = false;
                }
            }
        }

        /// <summary>
        /// Records that this peer created the offer; the reliable data transport later receives
        /// this flag.
        /// </summary>
        private void CreateOffer(SessionDescriptionRequirements sessionInfo, Promise<SessionDescription> promise)
        {
            this._IsOfferer = true;
            this._SessionDescriptionManager.CreateOffer(sessionInfo, promise);
        }

        private void CreateAnswer(SessionDescriptionRequirements sessionInfo, Promise<SessionDescription> promise)
        {
            this._IsOfferer = false;
            this._SessionDescriptionManager.CreateAnswer(sessionInfo, promise);
        }

        private List<Candidate> _CachedLocalCandidates = new List<Candidate>();
        /// <summary>
        /// Turns one gathered candidate into per-stream candidates. Ignored while New or
        /// terminating. For each core using this gatherer, each non-bundled stream whose RTP core
        /// is that core gets a candidate. The candidate has component 1 on an RTP ICE transport, 2
        /// otherwise, and is tagged with the stream index. With trickle ICE while Connecting or
        /// Connected they are raised at once; otherwise they wait in the cache for
        /// DoSendCachedLocalCandidates.
        /// </summary>
        private void ProcessNewLocalCandidate(Ice.Gatherer gatherer, VALMEBEX.IceLink.Ice.Candidate iceCandidate)
        {
            bool dispatchLocalCandidatesDirectly = false;
            List<Candidate> localCandidates = new List<Candidate>();

            lock (this.ConnectionLock)
            {
                if (this.State != ConnectionState.Closed && this.State != ConnectionState.Closing && this.State != ConnectionState.Failing && this.State != ConnectionState.Failed && this.State != ConnectionState.New)
                {
                    List<CoreTransport> coreTransports = null;
                    if (this._CoreTransportsForGatherer.TryGetValue(gatherer.Id, out coreTransports))
                    {
                        foreach (CoreTransport csc in coreTransports)
                        {
                            Ice.Transport it = csc.IceTransport;
                            List<Stream> streams = null;
                            if (this._StreamsForIceTransport.TryGetValue(it.Id, out streams))
                            {
                                var coreComponent = csc.IceTransport.Component == VALMEBEX.IceLink.Ice.Component.Rtp
                                ? 1
                                : 2;
                                foreach (Stream stream in streams)
                                {
                                    if (!stream.Bundled && stream.CoreTransportRtp.Id == csc.Id)
                                    {
                                        Candidate localCandidate = iceCandidate.ToCandidate(coreComponent, stream.Index);
                                        // New candidates start as not dispatched.
                                        localCandidate.Dispatched = false;
                                        localCandidates.Add(localCandidate);
                                        stream.AddLocalCandidate(localCandidate);
                                    }
                                }
                            }
                        }
                    }

                    if (this.State == ConnectionState.Connected ||
                        this.State == ConnectionState.Connecting)
                    {
                        if (this.UseTrickleIce)
                        {
                            dispatchLocalCandidatesDirectly = true;
                        }
                        else
                        {
                            // If we are Connected or Connecting, but the UseTrickleIce is false, we should
                            // cache our local candidates until the next renegotiation event.
                            this._CachedLocalCandidates.AddRange(localCandidates);
                        }
                    }
                    else
                    {
                        this._CachedLocalCandidates.AddRange(localCandidates);
                    }
                }
                // Raising happens while ConnectionLock is still held.
                if (dispatchLocalCandidatesDirectly)
                {
                    foreach (Candidate candidate in localCandidates)
                    {
                        this.RaiseLocalCandidate(candidate);
                    }
                }
            }
        }

        /// <summary>
        /// Raises and clears the cached candidates. The cache is copied and emptied before any
        /// candidate is raised.
        /// </summary>
        protected override void DoSendCachedLocalCandidates()
        {
            Candidate[] localCandidates = this._CachedLocalCandidates.ToArray();
            this._CachedLocalCandidates.Clear();
            foreach (Candidate candidate in localCandidates)
            {
                this.RaiseLocalCandidate(candidate);
            }
        }

        /// <summary>
        /// Reacts to gatherer state. Failed, Closing or Closed while the connection runs: Failed
        /// only logs and a close fails the connection, unless the gatherer was disabled on purpose.
        /// Such a gatherer is forgotten once Closed or Failed. During Closing or Failing, a Closed
        /// gatherer schedules VerifyGatherersDown. After the connection has ended, handlers are
        /// detached. Gathering starts the related RTCP gatherer. Every path recomputes the
        /// aggregate state.
        /// </summary>
        private void ProcessGathererStateChange(Ice.Gatherer gatherer)
        {
            lock (this.ConnectionLock)
            {
                // A null gatherer is handled as Closed.
                IceGatheringState state = (gatherer == null) ? IceGatheringState.Closed : gatherer.State;
                if (state == IceGatheringState.Failed || state == IceGatheringState.Closing || state == IceGatheringState.Closed)
                {
                    if (this.State != ConnectionState.Closing &&
                        this.State != ConnectionState.Closed &&
                        this.State != ConnectionState.Failing &&
                        this.State != ConnectionState.Failed &&
                        !gatherer.ClosingShouldNotTriggerGlobalNonGracefulShutdown)
                    {
                        String message = "";
                        if (state == IceGatheringState.Failed)
                        {
                            message = String.Format("Connection {0}: Gatherer {1} error {2}", this.Id, gatherer.Id, (gatherer.Error != null ? gatherer.Error.GetDescription() : "Generic gatherer error."));
                            _log.Error(message);
                        }
                        else
                        {
                            message = String.Format("Connection {0}: Gatherer {1} shut down unexpectedly. Connection will shut down.", this.Id, gatherer.Id);
                            Error error = new Error(ErrorCode.ConnectionTransportClosed, new Exception(message));
                            this.ShutdownOnFailure(error, TransportType.Gatherer, gatherer.Id);
                        }
                    }
                    else if (gatherer.ClosingShouldNotTriggerGlobalNonGracefulShutdown)
                    {
                        if (state == IceGatheringState.Closed || state == IceGatheringState.Failed)
                        {
                            this._Gatherers.Remove(gatherer.Id);
                            gatherer.OnStateChange -= this.ProcessGathererStateChange;
                            gatherer.OnLocalCandidate -= this.ProcessNewLocalCandidate;

                            _log.Debug(String.Format("Gatherer {0} shut down gracefully.", gatherer.Id));
                        }
                    }
                    else if (this.State == ConnectionState.Closing ||
                        this.State == ConnectionState.Failing)
                    {
                        if (state == IceGatheringState.Closed)
                        {
                            _log.Debug(String.Format("Gatherer {0} shut down gracefully.", gatherer.Id));

                            // Runs VerifyGatherersDown once from the scheduler; only the latest
                            // item is kept in the field.
                            this._VerifyGatherersDownScheduledItem = new ScheduledItem(this.VerifyGatherersDown, 1, ScheduledItem.Unset, ScheduledItem.Unset, 1);
                            this._Scheduler.Add(this._VerifyGatherersDownScheduledItem);
                        }
                    }
                    else if (this.State == ConnectionState.Closed ||
                        this.State == ConnectionState.Failed)
                    {
                        _log.Debug(String.Format("Gatherer reports being in {1} state, but Connection {0} is already closed.", this.Id, state.ToString()));
                        gatherer.OnStateChange -= this.ProcessGathererStateChange;
                        gatherer.OnLocalCandidate -= this.ProcessNewLocalCandidate;
                    }

                    this.UpdateConnectionGatheringState();
                }
                else if (state == IceGatheringState.Gathering)
                {
                    // RTCP gatherers are not started by CommenceGathering; they start here once
                    // their RTP gatherer begins gathering.
                    Ice.Gatherer rtcpGatherer = gatherer.RelatedRtcpGatherer;
                    if (rtcpGatherer != null)
                    {
                        rtcpGatherer.Start();
                    }
                    this.UpdateConnectionGatheringState();
                }
                else
                {
                    this.UpdateConnectionGatheringState();
                }
            }
        }

        /// <summary>
        /// Folds gatherer states, with Failed and Closing counting like Closed. One Complete and
        /// one Closed give Complete, and all Closed gives Closed. One New and one Complete clear
        /// newState, completeState and closedState together, so no branch matches and the state
        /// stays as it was. No gatherers at all leaves newState true, which gives New.
        /// </summary>
        private void UpdateConnectionGatheringState()
        {
            Boolean gathering = false;
            Boolean newState = true;
            Boolean completeState = true;
            Boolean closedState = true;

            // Iterate over each of the gatherers and set the state
            foreach (Ice.Gatherer gatherer in this._Gatherers.Values)
            {
                if (gatherer.State == IceGatheringState.New)
                {
                    completeState = false;
                    closedState = false;
                }
                else if (gatherer.State == IceGatheringState.Gathering)
                {
                    newState = false;
                    gathering = true;
                    completeState = false;
                    closedState = false;
                }
                else if (gatherer.State == IceGatheringState.Complete)
                {
                    newState = false;
                    // completeState && true keeps the flag as it was, so Complete neither sets nor
                    // clears it.
                    completeState = completeState && true;
                    closedState = false;
                }
                else if (gatherer.State == IceGatheringState.Closing ||
                         gatherer.State == IceGatheringState.Closed ||
                         gatherer.State == IceGatheringState.Failed)
                {
                    newState = false;
                    completeState = completeState && true;
                    closedState = closedState && true;
                }
            }

            // Update the gathering state as appropriate
            if (newState)
            {
                this.GatheringState = IceGatheringState.New;
            }
            else if (gathering)
            {
                this.GatheringState = IceGatheringState.Gathering;
            }
            else if (completeState && !closedState)
            {
                this.GatheringState = IceGatheringState.Complete;
            }
            else if (closedState)
            {
                this.GatheringState = IceGatheringState.Closed;
            }
        }

        /// <summary>
        /// Final teardown step, which does nothing once Closed or Failed. A gatherer counts as down
        /// when Closed or Failed, or in any state while the connection is Failing; down gatherers
        /// lose their handlers. When all are down, the core lists are cleared and every stream is
        /// closed. Closing then becomes Closed, and Failing becomes Failed.
        /// </summary>
        private void VerifyGatherersDown(ScheduledItem item)
        {
            lock (this.ConnectionLock)
            {
                if (this.State == ConnectionState.Failed || this.State == ConnectionState.Closed)
                {
                    return;
                }
                else
                {
                    Boolean closed = true;

                    if (this._Gatherers != null)
                    {
                        foreach (string key in this._Gatherers.Keys)
                        {
                            Ice.Gatherer gatherer = this._Gatherers[key];
                            if (gatherer.State != IceGatheringState.Closed && gatherer.State != IceGatheringState.Failed && this.State != ConnectionState.Failing)
                            {
                                closed = false;
                            }
                            else
                            {
                                gatherer.OnLocalCandidate -= this.ProcessNewLocalCandidate;
                                gatherer.OnStateChange -= this.ProcessGathererStateChange;
                            }
                        }
                    }

                    if (closed)
                    {
                        this._PrimaryCoreTransports.Clear();
                        this._SecondaryCoreTransports.Clear();

                        foreach (Stream stream in this._Streams.Values)
                        {
                            stream.Close();
                        }

                        if (this.State == ConnectionState.Closing)
                        {
                            this.SetState(ConnectionState.Closed);
                        }
                        else if (this.State == ConnectionState.Failing)
                        {
                            this.SetState(ConnectionState.Failed);
                        }
                        _log.Debug("Connection shut down.");
                    }
                }
            }
            return;
        }

	    /// <summary>
        /// Check if there are any core transports that use this gatherer before stopping the gatherer.
        ///
        /// Returns true if the gatherer was successfully stopped.
        /// </summary>
        private Boolean StopGatherer(Ice.Gatherer gatherer)
        {
			lock (this.ConnectionLock)
			{
				return this.DoStopGatherer(gatherer);
			}
        }

        /// <summary>
        /// Check if there are any core transports that use this gatherer before stopping the gatherer.
        /// 
        /// Returns true if the gatherer was successfully stopped.
        /// </summary>
        private Boolean DoStopGatherer(Ice.Gatherer gatherer)
        {
            // An exception from Stop fails the connection, and the method still returns true.
            try
            {
                List<CoreTransport> coreTransports = null;
                if (this._CoreTransportsForGatherer.TryGetValue(gatherer.Id, out coreTransports) && coreTransports.Count > 0)
                {
                    _log.Debug(String.Format("A request to stop gatherer {0} has been made; however, {1} transports still use it.", gatherer.Id, coreTransports.Count.ToString()));
                    return false;
                }
                else
                {
                    _log.Debug(String.Format("Shutting down gatherer {0}.", gatherer.Id));

                    gatherer.Stop();
                }
            }
            catch (Exception ex)
            {
                String message = String.Format("No Gatherer transport found for Core Transport while shutting down. Will attempt to close all remaining inner transports.");
                _log.Error(message, ex);
                this.ShutdownOnFailure(new Error(ErrorCode.ConnectionInvalidArchitecture, ex), TransportType.Gatherer, gatherer.Id);
            }

            return true;
        }
        #endregion

        #region Connection Events

        /// <summary>
        /// Raised when the remote peer sends a new stream description.
        /// </summary>
        public Function1<StreamDescription, Stream> OnRemoteAddStream
        {
            get;
            set;
        }

        /// <summary>
        /// Raised when the remote peer removes a stream description.
        /// </summary>
        public Action1<Stream> OnRemoteRemoveStream
        {
            get;
            set;
        }
        #endregion

        #region Streams
        /// <summary>
        /// Ordered collection; DoAddRemoteCandidate looks streams up here by SDP media index.
        /// </summary>
        private StreamCollection _Streams = new StreamCollection();

        /// <summary>
        /// Gets the actual streams.
        /// </summary>
        public override Stream[] Streams
        {
            get
            {
                return this._Streams.Values;
            }
        }

        /// <summary>
        /// Created on first read. The setter casts, so a manager of another type fails the cast.
        /// </summary>
        internal override SessionDescriptionManagerBase<Stream, AudioStream, VideoStream, DataStream, DataChannel> SessionDescriptionManager {
            get {
                if (this._SessionDescriptionManager == null)
                {
                    this._SessionDescriptionManager = new SessionDescriptionManager();
                }
                return this._SessionDescriptionManager;
            }
            set {
				this._SessionDescriptionManager = (SessionDescriptionManager)value;
			}
        }

        /// <summary>
        /// Gets all audio streams.
        /// </summary>
        public override AudioStream[] AudioStreams
        {
            // Builds a new array on each read, filtered by type in collection order.
            get
            {
                List<AudioStream> audioStreams = new List<AudioStream>();
                foreach (Stream stream in this.Streams)
                {
                    if (stream.Type == IceLink.StreamType.Audio)
                    {
                        audioStreams.Add((AudioStream)stream);
                    }
                }
                return audioStreams.ToArray();
            }
        }

        /// <summary>
        /// Gets all video streams.
        /// </summary>
        public override VideoStream[] VideoStreams
        {
            get
            {
                List<VideoStream> videoStreams = new List<VideoStream>();
                foreach (Stream stream in this.Streams)
                {
                    if (stream.Type == IceLink.StreamType.Video)
                    {
                        videoStreams.Add((VideoStream)stream);
                    }
                }
                return videoStreams.ToArray();
            }
        }

        /// <summary>
        /// Gets all data streams.
        /// </summary>
        public override DataStream[] DataStreams
        {
            get
            {
                List<DataStream> dataStreams = new List<DataStream>();
                foreach (Stream stream in this.Streams)
                {
                    if (stream.Type == IceLink.StreamType.Application)
                    {
                        dataStreams.Add((DataStream)stream);
                    }
                }
                return dataStreams.ToArray();
            }
        }

        /// <summary>
        /// Get the stream by type.
        /// </summary>
        public TStream GetStreamByType<TStream>(StreamType type) where TStream : Stream
        {
            return this._Streams.GetByType<TStream>(type);
        }

        /// <summary>
        /// Gets all the streams of type.
        /// </summary>
        public List<TStream> GetStreamsByType<TStream>(StreamType type) where TStream : Stream
        {
            return this._Streams.GetManyByType<TStream>(type);
        }
        #endregion

        #region Timeout
        /// <summary>
        /// Runs from the scheduler. A connection still Initializing or Connecting fails with
        /// ConnectionNotEstablished; in any other state nothing happens.
        /// </summary>
        private void EstablishConnectionTimeout(ScheduledItem item)
        {
            lock (this.ConnectionLock)
            {
                if (this.State == ConnectionState.Connecting || this.State == ConnectionState.Initializing)
                {
                    this.ShutdownOnFailure(new Error(ErrorCode.ConnectionNotEstablished, new Exception("Could not establish connectivity with remote peer. Shutting down connection.")), TransportType.Unset, "");
                }
            }
            return;
        }
        #endregion
        /// <summary>
        /// Removes cached, not yet raised candidates for one media index and component, where 1 is
        /// RTP and 2 is RTCP.
        /// </summary>
        private void ClearLocalCachedCandidates(int sdpMediaIndex, int component)
        {
            Candidate[] localCandidateCache = this._CachedLocalCandidates.ToArray();
            foreach (Candidate candidate in localCandidateCache)
            {
                if (candidate.SdpMediaIndex == sdpMediaIndex && candidate.SdpCandidateAttribute.ComponentId == component)
                {
                    this._CachedLocalCandidates.Remove(candidate);
                }
            }
        }

        /// <summary>
        /// Retires a primary core whose streams are now bundled elsewhere. Drops cached RTP
        /// candidates for the media index unless it is -1, and adds the core's streams to the new
        /// core's ICE and DTLS lists. Then removes the old core from the primary list and disables
        /// it, so its closing does not fail the connection.
        /// </summary>
        private void DisablePrimaryComponent(CoreTransport disableCoreTransport, CoreTransport newCoreTransport, int sdpMediaIndex)
        {
            if (sdpMediaIndex != -1)
            {
                this.ClearLocalCachedCandidates(sdpMediaIndex, 1);
            }
            if (disableCoreTransport != null)
            {
                List<Stream> streams = null;
                String streamNames = "";
                int count = 0;
                if (this._StreamsForIceTransport.TryGetValue(disableCoreTransport.IceTransport.Id, out streams))
                {
                    count = streams.Count;
                    foreach (Stream stream in streams)
                    {
                        streamNames += stream.Id + " ";
                    }
                    // Builds the log phrase: one stream with id a gives stream a is, and two give
                    // streams a b are.
                    if (count == 1)
                    {
                        streamNames = "stream " + streamNames + "is";
                    }
                    else
                    {
                        streamNames = "streams " + streamNames + "are";
                    }

                    if (newCoreTransport != null)
                    {
                        foreach (Stream stream in streams)
                        {
                            VALMEBEX.IceLink.Dtls.Transport newDtlsTransport = newCoreTransport.DtlsTransport;
                            VALMEBEX.IceLink.Ice.Transport newIceTransport = newCoreTransport.IceTransport;

                            if (newIceTransport != null)
                            {
                                String iceTransportId = newIceTransport.Id;
                                this.AddToDictionaryList<Stream>(this._StreamsForIceTransport, iceTransportId, stream);
                            }
                            if (newDtlsTransport != null)
                            {
                                String dtlsTransportId = newDtlsTransport.Id;
                                this.AddToDictionaryList<Stream>(this._StreamsForDtlsTransport, dtlsTransportId, stream);
                            }
                        }
                    }
                }

                _log.Debug(String.Format("Core Transport {0} will be disabled because {1} now bundled with other stream.", disableCoreTransport.Id, streamNames));
                this._PrimaryCoreTransports.Remove(disableCoreTransport);
                this.DisableCoreTransport(disableCoreTransport);
            }
        }

        /// <summary>
        /// Applies RTCP multiplexing to one media stream. Drops the cached and stream candidates of
        /// component 2 and points RTCP traffic at the RTP transport. Detaches the RTCP parts from
        /// the primary ICE transport and gatherer, then removes and disables the separate RTCP
        /// core.
        /// </summary>
        private void DisableSecondaryComponent(Stream stream, int sdpMediaIndex)
        {
            this.ClearLocalCachedCandidates(sdpMediaIndex, 2);
            stream.EraseLocalCandidatesForComponent(2);

            CoreTransport secondaryCoreTransport = stream.CoreTransportRtcp;
            CoreTransport primaryCoreTransport = stream.CoreTransportRtp;

            if (stream.Type == StreamType.Audio)
            {
                VALMEBEX.IceLink.Rtp.Transport<AudioFrame, AudioBuffer, AudioBufferCollection, AudioFormat, AudioFormatCollection> audioTransport = ((AudioStream)stream).RtpTransport;
                if (audioTransport != null)
                {
                    // The RTP transport's RtcpTransport now refers to its RtpTransport, so RTCP
                    // shares the RTP path.
                    audioTransport.RtcpTransport = audioTransport.RtpTransport;
                }
            }
            else
            {
                VALMEBEX.IceLink.Rtp.Transport<VideoFrame, VideoBuffer, VideoBufferCollection, VideoFormat, VideoFormatCollection> videoTransport = ((VideoStream)stream).RtpTransport;
                if (videoTransport != null)
                {
                    videoTransport.RtcpTransport = videoTransport.RtpTransport;
                }
            }

            if (primaryCoreTransport != null)
            {
                VALMEBEX.IceLink.Ice.Transport iceTransport = primaryCoreTransport.IceTransport;
                VALMEBEX.IceLink.Ice.Gatherer rtpGatherer = primaryCoreTransport.Gatherer;
                iceTransport.RemoveRtcpTransport();
                rtpGatherer.RemoveRtcpGatherer();
            }

            if (secondaryCoreTransport != null)
            {
                _log.Debug(String.Format("Multiplexing is supported for stream {0} of type {1}. Secondary (Rtcp) component will be disabled and related sockets will be closed.", stream.Id, stream.Type == StreamType.Audio ? "Audio" : stream.Type == StreamType.Video ? "Video" : "Data"));
                stream.CoreTransportRtcp = null;
                this._SecondaryCoreTransports.Remove(secondaryCoreTransport);
                this.DisableCoreTransport(secondaryCoreTransport);
            }
        }

        /// <summary>
        /// Marks each layer so its closing is treated as expected and stops the bundle transport.
        /// Then stops only the highest layer present: DTLS, else ICE, else the gatherer. Each
        /// layer's down handler then stops the one below it.
        /// </summary>
        private void DisableCoreTransport(CoreTransport coreTransport)
        {
            BundleTransport bundleTransport = coreTransport.BundleTransport;
            Dtls.Transport dtlsTransport = coreTransport.DtlsTransport;
            VALMEBEX.IceLink.Ice.Transport iceTransport = coreTransport.IceTransport;
            VALMEBEX.IceLink.Ice.Gatherer gatherer = coreTransport.Gatherer;

            if (dtlsTransport != null)
            {
                dtlsTransport.ClosingShouldNotTriggerGlobalNonGracefulShutdown = true;
            }
            if (iceTransport != null)
            {
                iceTransport.ClosingShouldNotTriggerGlobalNonGracefulShutdown = true;
            }
            if (gatherer != null)
            {
                gatherer.ClosingShouldNotTriggerGlobalNonGracefulShutdown = true;
            }

            if (bundleTransport != null)
            {
                bundleTransport.Stop();
            }

            if (dtlsTransport != null)
            {
                dtlsTransport.Stop();
            }
            else if (iceTransport != null)
            {
                iceTransport.Stop();
            }
            else if (gatherer != null)
            {
                gatherer.Stop();
            }
        }

        #region Session Description
        /// <summary>
        /// Get or set whether streams should be linked to the single clock source and drive each other's timing through synchronization mechanism.
        /// </summary>
        [Obsolete]
        public bool SynchronizeMediaStreams
        {
            // True if any synchronizable stream still has output synchronization enabled. Every
            // read logs a deprecation warning.
            get
            {
                _log.Warn("Getting the value of SynchronizeMediaStreams is deprecated. Use MediaStream.OutputSynchronizationDisabled instead.");
                foreach (Stream stream in this.Streams)
                {
                    var syncableStream = (stream as ISynchronizableStream);
                    if (syncableStream != null && !syncableStream.OutputSynchronizationDisabled)
                    {
                        return true;
                    }
                }
                return false;
            }
            set
            {
                // Sets OutputSynchronizationDisabled to the inverse of value on every
                // synchronizable stream.
                _log.Warn("Setting the value of SynchronizeMediaStreams is deprecated. Use MediaStream.OutputSynchronizationDisabled instead.");
                foreach (Stream stream in this.Streams)
                {
                    var syncableStream = (stream as ISynchronizableStream);
                    if (syncableStream != null)
                    {
                        syncableStream.OutputSynchronizationDisabled = !value;
                    }
                }
            }
        }

        /// <summary>
        /// Finishes processing a description after the base class. MaxBundle requires exactly one
        /// bundle group. Then remote candidates are added and the secondary components listed by
        /// the manager are disabled. For answers and local descriptions, transports are reassigned
        /// for bundling. Renegotiations stop there. For remote descriptions, synchronizable streams
        /// that share a remote mid are synchronized, with the first as master, when the master has
        /// outputs.
        /// </summary>
        protected override Error DoProcessDescription(SessionDescription description, bool isLocalDescription)
        {
            this._SessionDescriptionManager.Clear();

            if (this.BundlePolicy == BundlePolicy.MaxBundle)
            {
                VALMEBEX.IceLink.Sdp.BundleGroup[] groups = description.SdpMessage.BundleGroups;
                if (groups == null || groups.Length != 1)
                {
                    throw new Exception("Local bundle policy is set to MaxBundle, but " + (isLocalDescription ? "local" : "remote") + " description does not indicate support for bundling.");
                }
            }

            // A base error is returned as it is, before any candidates or components are touched.
            Error err = base.DoProcessDescription(description, isLocalDescription);

            if (err != null)
            {
                return err;
            }

            // Processing Streams without a description usually takes care of connecting new streams.
            // However, Streams with the same SdpMedia description (as is the case if Bundle proposed)
            // need to be combined manually after SetDescription

            foreach (Candidate candidate in this._SessionDescriptionManager.RemoteCandidates)
            {
                AddRemoteCandidate(candidate);
            }

            foreach (Pair<Stream, int> pair in this._SessionDescriptionManager.DisableSecondaryComponents)
            {
                DisableSecondaryComponent(pair.Item1, pair.Item2);
            }

            if (!description.IsOffer || isLocalDescription)
            {
                var results = BundleDescriptionManager.ReassignTransportsAndUpdateProperties(description, this.Streams, isLocalDescription);
                foreach (var result in results.Item1)
                {
                    // Each result names the core to retire, the core replacing it and the media
                    // index.
                    this.DisablePrimaryComponent(result.Item1, result.Item2, result.Item3.Value);
                }
                foreach (var stream in results.Item2)
                {
                    // A stream whose bundle core differs from its RTP core is removed from that
                    // bundle core's ICE and DTLS stream lists. Every listed stream then drops its
                    // bundle core reference.
                    var bundledCoreTransport = stream.BundleCoreTransport;
                    var rtpCoreTransport = stream.CoreTransportRtp;
                    if (bundledCoreTransport != null && bundledCoreTransport.Id != rtpCoreTransport.Id)
                    {
                        var iceTransport = bundledCoreTransport.IceTransport;
                        var dtlsTransport = bundledCoreTransport.DtlsTransport;
                        List<Stream> streams = null;
                        if (iceTransport != null && this._StreamsForIceTransport.TryGetValue(iceTransport.Id, out streams))
                        {
                            streams.Remove(stream);
                        }
                        if (dtlsTransport != null && this._StreamsForDtlsTransport.TryGetValue(dtlsTransport.Id, out streams))
                        {
                            streams.Remove(stream);
                        }
                    }
                    stream.BundleCoreTransport = null;
                }
            }

            // A renegotiation skips output synchronization and returns here.
            if (description.Renegotiation)
            {
                return null;
            }

            if (!isLocalDescription)
            {
                // For bundled streams, ensure that the same synchronize context is used between the respective
                // audio and video outputs, even if the actual rendered outputs are different.
                // Master is designated as the one whose outputs are not set.
                Dictionary<String, List<ISynchronizableStream>> bundleStreamsDic = new Dictionary<string, List<ISynchronizableStream>>();
                // Groups synchronizable streams with synchronization enabled by remote media id,
                // keeping Streams order within each group.
                foreach (var stream in this.Streams)
                {
                    var syncableStream = (stream as ISynchronizableStream);
                    if (syncableStream != null && !syncableStream.OutputSynchronizationDisabled)
                    {
                        var mid = syncableStream.RemoteDescriptionMediaId;
                        if (mid != null)
                        {
                            List<ISynchronizableStream> streams = null;
                            if (!bundleStreamsDic.TryGetValue(mid, out streams))
                            {
                                bundleStreamsDic[mid] = streams = new List<ISynchronizableStream>();
                            }
                            streams.Add(syncableStream);
                        }
                    }
                }

                foreach (var streamsListKey in bundleStreamsDic.Keys)
                {
                    var streamsList = bundleStreamsDic[streamsListKey];
                    if (streamsList.Count > 1)
                    {
                        // The first stream of a group is master, and synchronization is applied
                        // only when that master has outputs.
                        var masterStream = streamsList[0];
                        if (!this.HasNullOutputs(masterStream as Stream))
                        {
                            var slaveStreams = streamsList.GetRange(1, streamsList.Count - 1).ToArray();
                            this.DoSynchronize(masterStream, slaveStreams);
                        }
                    }
                }
            }

            return null;
        }

        /// <summary>
        /// True when an audio or video stream has null or empty outputs; any other type throws.
        /// </summary>
        private bool HasNullOutputs(Stream stream)
        {
            if (stream.Type == StreamType.Audio)
            {
                return (stream as AudioStream).Outputs == null || (stream as AudioStream).Outputs.Length == 0;
            }
            else if (stream.Type == StreamType.Video)
            {
                return (stream as VideoStream).Outputs == null || (stream as VideoStream).Outputs.Length == 0;
            }
            else
            {
                throw new Exception("Cannot test whether a stream other than of type Audio and Video has null outputs");
            }
        }

        /// <summary>
        /// Collects synchronizers from slave streams that have outputs. A slave with outputs but no
        /// synchronizers is logged and skipped.
        /// </summary>
        private ISynchronizer[] GetSlaveSynchronizers(ISynchronizableStream[] streams)
        {
            List<ISynchronizer> slaveSynchronizers = new List<ISynchronizer>();
            foreach (ISynchronizableStream slaveStream in streams)
            {
                if (!this.HasNullOutputs(slaveStream as Stream))
                {
                    var synchronizers = slaveStream.Synchronizers;
                    if (synchronizers == null || synchronizers.Length == 0)
                    {
                        _log.Warn(String.Format("Cannot synchronize slave {0} stream {1} rendering. Stream outputs do not contain any synchronizers.", slaveStream.Type.ToString(), slaveStream.Id));
                    }
                    else
                    {
                        slaveSynchronizers.AddRange(synchronizers);
                    }
                }
            }
            return slaveSynchronizers.ToArray();
        }

        /// <summary>
        /// Links slaves to a master. Activates synchronizers if the master has any, and subscribes
        /// so slaves adopt the master's context once it is ready. Then synchronizes the slaves
        /// before the master; the handler is attached before the master starts.
        /// </summary>
        private void DoSynchronize(ISynchronizableStream masterStream, ISynchronizableStream[] slaveStreams)
        {
            var masterSynchronizers = masterStream.Synchronizers;
            if (masterSynchronizers == null)
            {
                _log.Warn(String.Format("Cannot synchronize master {0} stream {1} rendering. Stream outputs do not contain any synchronizers.", masterStream.Type.ToString(), masterStream.Id));
            }
            else
            {
                this.DoSynchronize(masterSynchronizers, this.GetSlaveSynchronizers(slaveStreams));
            }

            masterStream.OnMasterSynchronizeContextReady += (SynchronizeContext context) =>
            {
                foreach (var slaveStream in slaveStreams)
                {
                    slaveStream.SynchronizeContext = context;
                }
            };

            foreach (var slaveStream in slaveStreams)
            {
                slaveStream.Synchronize(false);
            }
            masterStream.Synchronize(true);
        }

        /// <summary>
        /// Master synchronizers are activated with the slave synchronizer list; slaves are
        /// activated with none.
        /// </summary>
        private void DoSynchronize(ISynchronizer[] masterSynchronizers, ISynchronizer[] slaveSynchronizers)
        {
            foreach (var master in masterSynchronizers)
            {
                master.Activate(true, slaveSynchronizers);
            }
            foreach (var slave in slaveSynchronizers)
            {
                slave.Activate(false, null);
            }
        }

        /// <summary>
        /// Creates an initial or renegotiated offer. New moves to Initializing, and any state other
        /// than Connected is rejected. Transports are prepared only while no primary core exists.
        /// With trickle ICE or finished gathering, the offer is created now. Otherwise the promise
        /// is parked until the GatheringState setter sees Complete.
        /// </summary>
        protected override bool DoCreateOffer(Promise<SessionDescription> promise)
        {
            lock (this.ConnectionLock)
            {
                if (this.State == ConnectionState.New)
                {
                    this.SetState(ConnectionState.Initializing);
                }
                else if (this.State != ConnectionState.Connected)
                {
                    promise.Reject(new Exception("SDP Renegotiation is only allowed when Connection is in the Connected state."));
                    return false;
                }

                // Mids are assigned before transports are built, since bundling decisions read
                // them.
                this._SessionDescriptionManager.SetMediaStreamIdentifications(this.AudioStreams, this.VideoStreams, this.DataStreams);

                Boolean result = true;
                if (this._PrimaryCoreTransports.Count == 0)
                {
                    result = this.PrepareTransports(null);
                }

                if (!result)
                {
				    // Preparation failed, so the connection's recorded error becomes the
				    // rejection.
				    promise.Reject(this.Error.Exception);
                    this._PromiseToBeResolved = null;
                    this._CreateOffer = false;
                    this._CreateAnswer = false;
                }
                else
                {
                    if (this.UseTrickleIce || this.GatheringState == IceGatheringState.Complete)
                    {
                        this._PromiseToBeResolved = null;
                        this._CreateOffer = false;
                        this._CreateAnswer = false;

					    SessionDescriptionRequirements sessionInfo = new SessionDescriptionRequirements(this.TieBreaker, this.TrickleIcePolicy, this.MultiplexPolicy, this.BundlePolicy);
                        this.CreateOffer(sessionInfo, promise);
                    }
                    else
                    {
                        this._PromiseToBeResolved = promise;
                        this._CreateOffer = true;
                    }
                }
            }
            return true;
        }

        /// <summary>
        /// Answers now with trickle ICE or finished gathering; otherwise parks the promise for the
        /// GatheringState setter. No connection-state check is made here.
        /// </summary>
        protected override void DoCreateAnswer(Promise<SessionDescription> promise)
        {
            lock (this.ConnectionLock)
            {
                if (!this.UseTrickleIce && this.GatheringState != IceGatheringState.Complete)
                {
                    this._PromiseToBeResolved = promise;
                    this._CreateAnswer = true;
                    return;
                }

    			SessionDescriptionRequirements sessionInfo = new SessionDescriptionRequirements(this.TieBreaker, this.TrickleIcePolicy, this.MultiplexPolicy, this.BundlePolicy);
                this.CreateAnswer(sessionInfo, promise);
            }
            return;
        }

        /// <summary>
        /// After the base update, converts the remote candidate's media index into the offerer's
        /// stream index.
        /// </summary>
        internal override void UpdateRemoteCandidateIndex(Candidate candidate) {
            base.UpdateRemoteCandidateIndex(candidate);
            candidate.SdpMediaIndex = this.SessionDescriptionManager.GetOffererStreamIndexFor(candidate.SdpMediaIndex);
        }

        /// <summary>
        /// Rewrites the candidate's media index into the offerer's numbering before raising it. An
        /// index with no mapping throws instead.
        /// </summary>
        protected override void RaiseLocalCandidate(Candidate localCandidate)
        {
            var index = this.SessionDescriptionManager.GetOffererStreamIndexFor(localCandidate.SdpMediaIndex);
            if (index > -1)
            {
                localCandidate.SdpMediaIndex = index;
            }
            else
            {
                throw new Exception(String.Format("Cannot raise local candidate. Mapping for the stream index {0} does not exist.", localCandidate.SdpMediaIndex.ToString()));
            }
            base.RaiseLocalCandidate(localCandidate);
        }

        /// <summary>
        /// Routes a remote candidate to the stream at its media index: component 1 goes to the RTP
        /// core and any other component to the RTCP core. A bundled stream, or a missing core,
        /// resolves with null without adding the candidate. An index past the end throws.
        /// </summary>
        protected override void DoAddRemoteCandidate(Promise<Candidate> promise, Candidate remoteCandidate)
        {
            int sdpMediaIndex = remoteCandidate.SdpMediaIndex;
            VALMEBEX.IceLink.Sdp.Ice.CandidateAttribute candidateAttribute = remoteCandidate.SdpCandidateAttribute;
            if (sdpMediaIndex >= this.Streams.Length)
            {
                throw new Exception("Candidate received with invalid media index.");
            }
            Stream stream = this.Streams[sdpMediaIndex];
            // Component 2 on a stream whose RTCP core was disabled finds null and is dropped
            // below.
            CoreTransport coreTransport = candidateAttribute.ComponentId == 1 ? stream.CoreTransportRtp : stream.CoreTransportRtcp;
            Boolean isBundled = false;
            lock (this.ConnectionLock)
            {
                isBundled = stream.Bundled;
            }
            if (coreTransport == null || isBundled)
            {
                promise.Resolve(null);
                return;
            }

            VALMEBEX.IceLink.Ice.Candidate iceCandidate = VALMEBEX.IceLink.Ice.Candidate.FromSdpCandidateAttribute(this.ConnectionLock, candidateAttribute);

            VALMEBEX.IceLink.Ice.Transport iceTransport = coreTransport.IceTransport;
            if (iceTransport != null)
            {
                iceTransport.AddRemoteCandidate(iceCandidate);
            }
            else
            {
                throw new Exception(String.Format("Could not add SDP candidate '{0}' for {1} stream. No Ice transport has been prepared.", candidateAttribute.ToString(), stream.Type.ToString(), candidateAttribute.ComponentId.ToString()));
            }
            promise.Resolve(remoteCandidate);
        }

        private SessionDescriptionManager _SessionDescriptionManager;

        /// <summary>
        /// Promise waiting for gathering in non-trickle mode, with flags telling whether it awaits
        /// an offer or an answer.
        /// </summary>
        private Promise<SessionDescription> _PromiseToBeResolved;
        private bool _CreateOffer = false;
        private bool _CreateAnswer = false;

        /// <summary>
        /// Gets the actual local description.
        /// </summary>
        public override SessionDescription LocalDescription
        {
            get
            {
                if(this._SessionDescriptionManager != null) {
                    return this._SessionDescriptionManager.LocalDescription;
                }
                return null;
            }
        }

        /// <summary>
        /// When the manager accepts the description, pushes header-extension settings to each
        /// stream's RTP transport. Then builds and starts streams added by renegotiation and calls
        /// BeginConnectingToPeer, which proceeds only while Initializing.
        /// </summary>
        private void SetDescription(SessionDescription description, bool local)
        {
            if (this._SessionDescriptionManager != null &&
                this._SessionDescriptionManager.SetDescription(description, local))
            {
                foreach (Stream stream in this.Streams)
                {
                    this.SetRtpHeaderExtensionsToTransports(stream);
                }
                this.StartRtpTransportForCachedNewStreams();
                this.BeginConnectingToPeer();
            }
        }

        /// <summary>
        /// Copies the stream's header-extension registry and the directions for absolute send time,
        /// SDES mid, RTP stream id and repaired RTP stream id into its RTP transport. A missing
        /// transport is logged as an error, and data streams are skipped.
        /// </summary>
        private void SetRtpHeaderExtensionsToTransports(Stream stream)
        {
            lock (this.ConnectionLock)
            {
                if (stream.Type == StreamType.Audio)
                {
                    AudioStream audioStream = (AudioStream)stream;
                    VALMEBEX.IceLink.Rtp.Transport<AudioFrame, AudioBuffer, AudioBufferCollection, AudioFormat, AudioFormatCollection> audioTransport = audioStream.RtpTransport;
                    if (audioTransport != null)
                    {
                        audioTransport.ExtensionParameters.RtpHeaderExtensionRegistry = audioStream.RtpHeaderExtensionRegistry;
				audioTransport.ExtensionParameters.AbsoluteSenderTimeDirection = audioStream.AbsoluteSenderTimeDirection;

					audioTransport.ExtensionParameters.SdesMidDirection = audioStream.SdesMidDirection;
					audioTransport.ExtensionParameters.SdesRtpStreamIdDirection = audioStream.SdesRtpStreamIdDirection;
					audioTransport.ExtensionParameters.SdesRepairedRtpStreamIdDirection = audioStream.SdesRepairedRtpStreamIdDirection;
				}
				else
				{
					Log.Error("Attempting to set RTP Header Extensions To RTP Transports, but RTP Transport is not set.");
				}
			}
			else if (stream.Type == StreamType.Video)
			{
				VideoStream videoStream = (VideoStream)stream;
				VALMEBEX.IceLink.Rtp.Transport<VideoFrame, VideoBuffer, VideoBufferCollection, VideoFormat, VideoFormatCollection> videoTransport = videoStream.RtpTransport;
				if (videoTransport != null)
				{
					videoTransport.ExtensionParameters.RtpHeaderExtensionRegistry = videoStream.RtpHeaderExtensionRegistry;
				videoTransport.ExtensionParameters.AbsoluteSenderTimeDirection = videoStream.AbsoluteSenderTimeDirection;

					videoTransport.ExtensionParameters.SdesMidDirection = videoStream.SdesMidDirection;
					videoTransport.ExtensionParameters.SdesRtpStreamIdDirection = videoStream.SdesRtpStreamIdDirection;
					videoTransport.ExtensionParameters.SdesRepairedRtpStreamIdDirection = videoStream.SdesRepairedRtpStreamIdDirection;
				}
				else
				{
					Log.Error("Attempting to set RTP Header Extensions To RTP Transports, but RTP Transport is not set.");
				}
			}
		}
	}

	/// <summary>
	/// Rejects a local offer while a remote offer is pending. Otherwise processes and applies the
	/// description under ConnectionLock. Any exception, including one thrown by processing, rejects
	/// the promise.
	/// </summary>
	protected override void DoSetLocalDescription(
		Promise<SessionDescription> promise,
		SessionDescription localDescription)
	{
		try
		{
			lock (this.ConnectionLock)
			{
				if (
					localDescription.IsOffer &&
					this.SignallingState == SignallingState.HaveRemoteOffer)
				{
					throw new Exception("Cannot set a local offer when we have a remote offer.");
				}

				this.ProcessAndSetDescription(localDescription, true, promise);
			}
		}
		catch (Exception ex)
		{
			promise.Reject(ex);
		}
	}

        /// <summary>
        /// Gets the actual remote description.
        /// </summary>
        public override SessionDescription RemoteDescription
        {
            get
            {
                if (this._SessionDescriptionManager != null)
                {
                    return this._SessionDescriptionManager.RemoteDescription;
                }
                return null;
            }
        }

        /// <summary>
        /// Accepts a remote renegotiation only if mid usage is unchanged, judged by each
        /// description's first media section. With equal section counts, no mids at all passes, and
        /// otherwise every new mid must already exist, with every section carrying one. Any other
        /// case goes to the bundle check, which requires the tagged section's mid to stay the same.
        /// Existing [a, v] and new [a, v, d] differ in count, so only that bundle check decides.
        /// </summary>
        internal static Boolean VerifyRenegotiationIsValid(SessionDescription newRemoteDescription, SessionDescription existingRemoteDescription)
        {
            int newStreams = newRemoteDescription.SdpMessage.MediaDescriptions.Length;
            int existingStreams = existingRemoteDescription.SdpMessage.MediaDescriptions.Length;
            Boolean newDescriptionHasSdpMid = newRemoteDescription.SdpMessage.MediaDescriptions[0].GetMediaStreamIdentifierAttribute() != null;
            Boolean existingDescriptionHasSdpMid = existingRemoteDescription.SdpMessage.MediaDescriptions[0].GetMediaStreamIdentifierAttribute() != null;

            if ((newDescriptionHasSdpMid && !existingDescriptionHasSdpMid) ||
                (!newDescriptionHasSdpMid & existingDescriptionHasSdpMid))
            {
                if (newDescriptionHasSdpMid)
                {
                    Log.Error("Attempted to renegotiate session, where the existing remote description did not contain SDP mid attributes, but the new remote description contains SDP mid attributes.");
                }
                else
                {
                    Log.Error("Attempted to renegotiate session, where the existing remote description contained SDP mid attributes, but the new remote description did not contain SDP mid attributes.");
                }
                return false;
            }

            if (newStreams == existingStreams)
            {
                String[] existingIdentifiers = new String[newStreams];
                String[] newIdentifiers = new String[newStreams];

                if (newDescriptionHasSdpMid == false &&
                    existingDescriptionHasSdpMid == false)
                {
                    return true;
                }

                for (int i = 0; i < newStreams; i++)
                {
                    var midAttribute = newRemoteDescription.SdpMessage.MediaDescriptions[i].GetMediaStreamIdentifierAttribute();
                    if (midAttribute != null)
                    {
                        if (newDescriptionHasSdpMid)
                        {
                            newIdentifiers[i] = midAttribute.IdentificationTag;
                        }
                        else
                        {
                            Log.Error("Attempted to renegotiate session, where the remote description contains SDP mid attributes for some but not for all the streams.");
                            return false;
                        }
                    }
                    else if (newDescriptionHasSdpMid)
                    {
                        Log.Error("Attempted to renegotiate session, where the remote description contains SDP mid attributes for some but not for all the streams.");
                        return false;
                    }

                    midAttribute = existingRemoteDescription.SdpMessage.MediaDescriptions[i].GetMediaStreamIdentifierAttribute();
                    if (midAttribute != null)
                    {
                        existingIdentifiers[i] = midAttribute.IdentificationTag;
                    }
                }

                Boolean contains = true;
                foreach (String identification in newIdentifiers)
                {
                    Boolean wasFound = false;
                    foreach (String existingIdentification in existingIdentifiers)
                    {
                        if (existingIdentification == identification)
                        {
                            wasFound = true;
                        }
                    }
                    contains = contains && wasFound;
                }

                if (contains)
                {
                    return true;
                }
            }

            {
                // Verify that the bundled stream did not change
                VALMEBEX.IceLink.Sdp.BundleGroup[] existingStreamBundledGroup = existingRemoteDescription.SdpMessage.BundleGroups;
                VALMEBEX.IceLink.Sdp.BundleGroup[] newBundledGroup = newRemoteDescription.SdpMessage.BundleGroups;

                // Gives up only when neither description has exactly one bundle group.
                if (existingStreamBundledGroup.Length != 1 && newBundledGroup.Length != 1)
                {
                    Log.Error("Attempted to renegotiate session by changing number of streams, where bundling is either not supported or number of bundle groups is greater than 1.");
                    return false;
                }

                String existingTaggedMidIdentifier = existingStreamBundledGroup[0].TaggedMSection.GetMediaStreamIdentifierAttribute().IdentificationTag;
                String newTaggedMidIdentifier = newBundledGroup[0].TaggedMSection.GetMediaStreamIdentifierAttribute().IdentificationTag;

                if (existingTaggedMidIdentifier != newTaggedMidIdentifier)
                {
                    Log.Error(String.Format("Attempted to renegotiate session by changing the stream in tagged m section. Existing {0}, now is {1}.", existingTaggedMidIdentifier, newTaggedMidIdentifier));
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Lets the application create streams for remote additions and drop removed ones. Each
        /// non-null stream returned by onRemoteAddStream gets the description's mid when it is not
        /// empty. A missing callback throws only when there is something for it to handle.
        /// </summary>
        internal static Stream[] ProcessStreamUpdate(Pair<StreamDescription[], Object[]> streamUpdate, Function1<StreamDescription, Stream> onRemoteAddStream, Action1<Stream> onRemoteRemoveStream)
        {
            StreamDescription[] capturedAddedDescriptions = streamUpdate.Item1;
            Function1<StreamDescription, Stream> onCapturedRemoteAddStream = onRemoteAddStream;
            List<Stream> addedStreams = new List<Stream>();

            if (onCapturedRemoteAddStream != null)
            {
                foreach (StreamDescription description in capturedAddedDescriptions)
                {
                    String identificationTag = description.MediaDescriptionIdentifier;

                    Stream remoteStream = onCapturedRemoteAddStream(description);
                    if (remoteStream != null)
                    {
                        if (!String.IsNullOrEmpty(identificationTag))
                        {
                            remoteStream.MediaStreamIdentification = identificationTag;
                        }
                        addedStreams.Add(remoteStream);
                    }
                }
            }
            else if (capturedAddedDescriptions != null && capturedAddedDescriptions.Length > 0)
            {
                throw new Exception("Remote peer has added new streams but Connection.OnAddStream property is not assigned.");
            }

            object[] capturedRemovedDescriptions = streamUpdate.Item2;
            Action1<Stream> capturedOnRemoveStream = onRemoteRemoveStream;
            if (capturedOnRemoveStream != null)
            {
                foreach (object removedStream in capturedRemovedDescriptions)
                {
                    capturedOnRemoveStream(removedStream as Stream);
                }
            }
            else if (capturedRemovedDescriptions != null && capturedRemovedDescriptions.Length > 0)
            {
                throw new Exception("Remote peer has removed existing streams but Connection.OnRemoveStream property is not assigned.");
            }

            return addedStreams.ToArray();
        }

        /// <summary>
        /// Applies a remote description under ConnectionLock. Once the first exchange has finished
        /// it counts as a renegotiation: it must pass VerifyRenegotiationIsValid, and streams the
        /// peer added or removed are registered or unregistered. MaxBundle needs bundle groups. A
        /// remote offer then makes this peer Controlled and prepares transports if none exist. Any
        /// exception rejects the promise.
        /// </summary>
        protected override void DoSetRemoteDescription(Promise<SessionDescription> promise, SessionDescription remoteDescription)
        {
            try
            {
                lock (this.ConnectionLock)
                {
                    remoteDescription.Renegotiation = this._SessionDescriptionManager.OriginalSignallingExchangeComplete;

                    // Item1 holds descriptions of streams the peer added, and Item2 the streams it
                    // removed.
                    var streamUpdate = this._SessionDescriptionManager.UpdateMediaStreamIdentifications(
                        remoteDescription,
                        this.AudioStreams,
                        this.VideoStreams,
                        this.DataStreams);

                    if (remoteDescription.Renegotiation)
                    {
                        if (!VerifyRenegotiationIsValid(remoteDescription, this.RemoteDescription))
                        {
                            throw new Exception("Remote description renegotiation is not valid.");
                        }

                        Stream[] newStreams = ProcessStreamUpdate(
                            streamUpdate,
                            this.OnRemoteAddStream,
                            this.OnRemoteRemoveStream
                        );

                        // Registered with renegotiation set, so their RTP transports start after
                        // the description is applied.
                        this.RegisterStreams(newStreams, true);
                        this.UnregisterStreams(streamUpdate.Item2);
                    }

                    BundleGroup[] bundleGroups = BundleDescriptionManager.ExtractBundleGroups(remoteDescription, this.Streams);
                    if (bundleGroups == null || bundleGroups.Length == 0)
                    {
                        if (this.BundlePolicy == BundlePolicy.MaxBundle)
                        {
                            throw new Exception("Local bundle policy is set to MaxBundle, but remote description does not indicate support for bundling.");
                        }
                    }

                    if (this.State == ConnectionState.New)
                    {
                        this.SetState(ConnectionState.Initializing);
                    }
                    else if (this.State != ConnectionState.Connected)
                    {
                        // Besides Connected, only the first remote description while Initializing
                        // is accepted, as after creating a local offer.
                        if (!(this.State == ConnectionState.Initializing && this._SessionDescriptionManager.RemoteDescription == null))
                        {
                            promise.Reject(new Exception("SDP Renegotiation is only allowed when Connection is in the Connected state."));
                            return;
                        }
                    }

                    // A second remote description that is not a renegotiation is refused.
                    if(remoteDescription.Renegotiation == false && this.RemoteDescription != null) {
                        throw new Exception("Remote description is already set.");
                    }

                    if (remoteDescription.IsOffer)
                    {
                        // The peer that answers takes the controlled ICE role.
                        this.IceRole = IceRole.Controlled;
                        Boolean operationPassed = true;
                        if (this._PrimaryCoreTransports.Count == 0)
                        {
                            operationPassed = this.PrepareTransports(bundleGroups);
                        }
                        if (!operationPassed)
                        {
                            promise.Reject(this.Error == null ? null : this.Error.Exception);
                        }
                    }
                    this.ProcessAndSetDescription(remoteDescription, false, promise);
                }
            }
            catch (Exception ex)
            {
                promise.Reject(ex);
            }
        }

        /// <summary>
        /// Shared by the local and remote paths. Processes the description, failing the connection
        /// and throwing on error, and drops DTLS where no stream needs it. Then applies the
        /// description and sets the signalling state, where an offer gives HaveLocalOffer or
        /// HaveRemoteOffer and an answer gives Stable. Finally resolves the promise with the
        /// description.
        /// </summary>
        private void ProcessAndSetDescription(SessionDescription description, Boolean isLocalDescription, Promise<SessionDescription> promise)
        {
            Error processDescriptionError = this.ProcessDescription(description, isLocalDescription);
            if (processDescriptionError != null)
            {
                this.ShutdownOnFailure(processDescriptionError, TransportType.Unset, null);
                if (processDescriptionError.Exception != null)
                {
                    throw processDescriptionError.Exception;
                }
                else
                {
                    throw new Exception(processDescriptionError.ToString());
                }
            }
            this.VerifyDtlsStillNeeded();

            if (isLocalDescription == true)
            {
                this.SetDescription(description, true);
                if (description.IsOffer)
                {
                    this.SignallingState = SignallingState.HaveLocalOffer;
                }
                else
                {
                    this.SignallingState = SignallingState.Stable;
                }
            }
            else
            {
                this.SetDescription(description, false);
                if (description.IsOffer)
                {
                    this.SignallingState = SignallingState.HaveRemoteOffer;
                }
                else
                {
                    this.SignallingState = SignallingState.Stable;
                }
            }
            promise.Resolve(description);
        }
        #endregion

        #region Connection Actions

        /// <summary>
        /// Starts a graceful close. When already terminating or terminated it returns false, and
        /// New goes straight through Closing to Closed and also returns false. Otherwise it sets
        /// Closing, stops each data stream's reliable transport and each media stream's RTP
        /// transport and listener, and disables and destroys media streams. A connection that was
        /// not Connected is set Closed at once. A Connected one closes through the down handlers,
        /// ending in VerifyGatherersDown.
        /// </summary>
        public override Boolean Close()
        {
            Boolean currentlyConnected = false;
            lock (this.ConnectionLock)
            {
                if (this.State == ConnectionState.Closing || this.State == ConnectionState.Closed || this.State == ConnectionState.Failing || this.State == ConnectionState.Failed)
                {
                    return false;
                }
                else if (this.State == ConnectionState.New)
                {
                    if (this.SetState(ConnectionState.Closing))
                    {
                        this.SetState(ConnectionState.Closed);
                    }
                    return false;
                }

                currentlyConnected = this.State == ConnectionState.Connected;
                if (!this.SetState(ConnectionState.Closing))
                {
                    return false;
                }
            }

            // This loop runs outside ConnectionLock.
            foreach (Stream stream in this.Streams)
            {
                if (stream.Type == IceLink.StreamType.Application)
                {
                    Reliable.Transport reliableDataTransport = ((DataStream)stream).ReliableDataTransport;
                    if (reliableDataTransport != null)
                    {
                        reliableDataTransport.Stop();
                    }
                    else
                    {
                        this.ShutdownOnFailure(new Error(ErrorCode.ConnectionInvalidArchitecture, new Exception(String.Format("Connection cannot shut down Reliable Data Transport for data stream {0}, because it is not assigned. Proceeding with shutting down subsequent transports.", stream.Id))), TransportType.Unset, String.Empty);
                    }
                }
                else if (stream.Type == IceLink.StreamType.Audio)
                {
                    AudioStream audioStream = (AudioStream)stream;
                    VALMEBEX.IceLink.Rtp.Transport<AudioFrame, AudioBuffer, AudioBufferCollection, AudioFormat, AudioFormatCollection> rtpTransport = audioStream.RtpTransport;
                    if (rtpTransport != null)
                    {
                        rtpTransport.Stop();

                        VALMEBEX.IceLink.Rtp.Listener rtpListener = rtpTransport.Listener;
                        if (rtpListener != null)
                        {
                            rtpListener.Stop();
                        }
                        else
                        {
                            this.ShutdownOnFailure(new Error(ErrorCode.ConnectionInvalidArchitecture, new Exception(String.Format("Connection cannot shut down RTP listener for audio stream {0}, because it is not assigned. Proceeding with shutting down subsequent transports.", stream.Id))), TransportType.Unset, String.Empty);
                        }
                    }
                    else
                    {
                        this.ShutdownOnFailure(new Error(ErrorCode.ConnectionInvalidArchitecture, new Exception(String.Format("Connection cannot shut down RTP Transport for audio stream {0}, because it is not assigned. Proceeding with shutting down subsequent transports.", stream.Id))), TransportType.Unset, String.Empty);
                    }

                    audioStream.Disabled = true;
                    audioStream.Destroy();
                }
                else if (stream.Type == IceLink.StreamType.Video)
                {
                    VideoStream videoStream = (VideoStream)stream;
                    VALMEBEX.IceLink.Rtp.Transport<VideoFrame, VideoBuffer, VideoBufferCollection, VideoFormat, VideoFormatCollection> rtpTransport = videoStream.RtpTransport;
                    if (rtpTransport != null)
                    {
                        rtpTransport.Stop();
                        VALMEBEX.IceLink.Rtp.Listener rtpListener = rtpTransport.Listener;
                        if (rtpListener != null)
                        {
                            rtpListener.Stop();
                        }
                        else
                        {
                            this.ShutdownOnFailure(new Error(ErrorCode.ConnectionInvalidArchitecture, new Exception(String.Format("Connection cannot shut down RTP listener for video stream {0}, because it is not assigned.Proceeding with shutting down subsequent transports.", stream.Id))), TransportType.Unset, String.Empty);
                        }
                    }
                    else
                    {
                        this.ShutdownOnFailure(new Error(ErrorCode.ConnectionInvalidArchitecture, new Exception(String.Format("Connection cannot shut down RTP Transport for video stream {0}, because it is not assigned.Proceeding with shutting down subsequent transports.", stream.Id))), TransportType.Unset, String.Empty);
                    }

                    videoStream.Disabled = true;
                    videoStream.Destroy();
                }
            }

            lock (this.ConnectionLock)
            {
                // Only a connection that never reached Connected is closed here directly.
                if (!currentlyConnected)
                {
                    this.SetState(ConnectionState.Closed);
                }
            }

            return true;
        }

        /// <summary>
        /// Hard stop used on failure. For every stream it detaches this class's handlers and stops
        /// the top transports. It then stops the bundle, DTLS and ICE transports and the gatherers
        /// of the stream's RTP and RTCP cores. Gatherer state handlers stay attached.
        /// VerifyGatherersDown is scheduled inside the per-stream loop, so one check is queued per
        /// stream.
        /// </summary>
        private void SimpleNonGracefulShutdown()
        {
            foreach (Stream stream in this.Streams)
            {
                if (stream.Type == IceLink.StreamType.Application)
                {
                    VALMEBEX.IceLink.Reliable.Transport reliableDataTransport = ((DataStream)stream).ReliableDataTransport;
                    if (reliableDataTransport != null)
                    {
                        reliableDataTransport.OnStateChange -= this.ProcessReliableDataTransportStateChange;
                        reliableDataTransport.Stop();
                    }
                    SctpTransport sctpTransport = ((DataStream)stream).SctpTransport;
                    if (sctpTransport != null)
                    {
                        sctpTransport.OnStateChange -= this.ProcessSctpTransportStateChange;
                        sctpTransport.Stop();
                    }
                }
                else if (stream.Type == IceLink.StreamType.Audio)
                {
                    AudioStream audioStream = (AudioStream)stream;
                    audioStream.Disabled = true;
                    audioStream.Destroy();
                    VALMEBEX.IceLink.Rtp.Transport<AudioFrame, AudioBuffer, AudioBufferCollection, AudioFormat, AudioFormatCollection> rtpTransport = audioStream.RtpTransport;
                    if (rtpTransport != null)
                    {
                        rtpTransport.OnStateChange -= this.ProcessMediaTransportStateChange;
                        rtpTransport.Stop();
                        VALMEBEX.IceLink.Rtp.Listener rtpListener = rtpTransport.Listener;
                        if (rtpListener != null)
                        {
                            rtpListener.OnStateChange -= this.ProcessRtpListenerStateChange;
                            rtpListener.Stop();
                        }
                    }
                }
                else if (stream.Type == IceLink.StreamType.Video)
                {
                    VideoStream videoStream = (VideoStream)stream;
                    videoStream.Disabled = true;
                    videoStream.Destroy();
                    VALMEBEX.IceLink.Rtp.Transport<VideoFrame, VideoBuffer, VideoBufferCollection, VideoFormat, VideoFormatCollection> rtpTransport = videoStream.RtpTransport;
                    if (rtpTransport != null)
                    {
                        rtpTransport.OnStateChange -= this.ProcessMediaTransportStateChange;
                        rtpTransport.Stop();
                        VALMEBEX.IceLink.Rtp.Listener rtpListener = rtpTransport.Listener;
                        if (rtpListener != null)
                        {
                            rtpListener.OnStateChange -= this.ProcessRtpListenerStateChange;
                            rtpListener.Stop();
                        }
                    }
                }

                CoreTransport coreRtpTransport = stream.CoreTransportRtp;
                CoreTransport coreRtcpTransport = stream.CoreTransportRtcp;
                if (coreRtpTransport != null)
                {
                    // Visits the RTP core alone, or the RTP core then the RTCP core.
                    foreach (CoreTransport transport in coreRtcpTransport == null ? new CoreTransport[] { coreRtpTransport } : new CoreTransport[] { coreRtpTransport, coreRtcpTransport })
                    {
                        BundleTransport bundleTransport = transport.BundleTransport;
                        if (bundleTransport != null)
                        {
                            bundleTransport.Stop();
                            this._BundleTransports.Remove(bundleTransport.Id);
                        }

                        VALMEBEX.IceLink.Dtls.Transport dtlsTransport = transport.DtlsTransport;
                        if (dtlsTransport != null)
                        {
                            dtlsTransport.OnStateChange -= this.ProcessDtlsTransportStateChange;
                            dtlsTransport.Stop();
                        }

                        Ice.Transport iceTransport = transport.IceTransport;
                        if (iceTransport != null)
                        {
                            iceTransport.OnStateChange -= this.ProcessIceTransportStateChange;
                            iceTransport.OnActiveCandidatePairChange -= this.ProcessActiveCandidatePairChange;
                            iceTransport.Stop();
                        }

                        Ice.Gatherer gatherer = transport.Gatherer;
                        if (gatherer != null)
                        {
                            gatherer.OnLocalCandidate -= this.ProcessNewLocalCandidate;
                            gatherer.Stop();
                        }
                    }
                }

                this._VerifyGatherersDownScheduledItem = new ScheduledItem(this.VerifyGatherersDown, 5000, ScheduledItem.Unset, ScheduledItem.Unset, 1);
                this._Scheduler.Add(this._VerifyGatherersDownScheduledItem);
            }
        }

        /// <summary>
        /// Single entry point for failures. Only when the connection is not already terminating,
        /// and its Failing transition succeeds, is the error logged and SimpleNonGracefulShutdown
        /// run; later failures are ignored.
        /// </summary>
        private void ShutdownOnFailure(Error error, TransportType causingTransport, String transportId)
        {
            lock (this.ConnectionLock)
            {
                if (!this.IsTerminatingOrTerminated && this.SetState(ConnectionState.Failing, error))
                {
                    _log.Error(String.Format("Error encountered: {0} Causing transport: {1}. Connection will shut down.", error.GetDescription(), causingTransport.ToString()));
                    this.SimpleNonGracefulShutdown();
                }
            }
        }
        #endregion

        /// <summary>
        /// Logger shared by all instances.
        /// </summary>
        private static ILog _log = Log.GetLogger(typeof(Connection));
    }
}
