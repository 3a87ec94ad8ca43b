namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Represents a direct connection to a remote peer.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public interface IConnection<TConnection, TStream, TAudioStream, TVideoStream, TDataStream>
    {
        /// <summary>
        /// The connection ID. Used to identify the connection during the signaling handshake
        /// and to ensure messages are sent between matching connections.
        /// </summary>
        string Id
        {
            // There is no setter, so callers cannot change the ID. The remote side matches
            // signalling messages against it, so both ends must agree on it.
            get;
        }

        /// <summary>
        /// The connection canonical name. Used to identify the client that the connection belongs
        /// to during the signaling handshake.
        /// </summary>
        string CanonicalName
        {
            // Read-only and exchanged during the handshake. It identifies the owning client, not
            // the individual connection.
            get;
        }

        /// <summary>
        /// When set, this value is exchanged during the signaling handshake. The intent is to
        /// allow any external identifier to be attached to a connection, for example, an account ID.
        /// </summary>
        string ExternalId
        {
            // The value is exchanged during the handshake, so set it before negotiation starts if
            // the peer must receive it. Changes are reported through OnExternalIdChange.
            get;
            set;
        }

        /// <summary>
        /// A tie-breaker uniquely identifying the owner of this connection during RTCP
        /// conflict resolution. This should be set to the same value as Client.LocalId. 
        /// </summary>
        string TieBreaker
        {
            // It must differ between the two peers. Equal tie-breakers leave RTCP conflict
            // resolution with nothing to decide on.
            get;
            set;
        }

        /// <summary>
        /// The negotiation timeout, in milliseconds, before considered timed out.
        /// The default value is 30000.
        /// </summary>
        int Timeout
        {
            // The value is in milliseconds, so the default 30000 is 30 seconds. It covers
            // negotiation only; tracks use DeadStreamTimeout.
            get;
            set;
        }

        /// <summary>
        /// The dead stream timeout, in milliseconds, before a track is given up on.
        /// The default value is 30000.
        /// </summary>
        int DeadStreamTimeout
        {
            // Also in milliseconds. The default 30000 gives a silent track 30 seconds before it is
            // given up on.
            get;
            set;
        }

        /// <summary>
        /// This connection's ICE gathering policy.
        /// The default value is IceGatherPolicy.All.
        /// </summary>
        IceGatherPolicy IceGatherPolicy
        {
            get;
            set;
        }

        /// <summary>
        /// This connection's trickle ICE policy.
        /// The default value is TrickleIcePolicy.Enabled.
        /// </summary>
        TrickleIcePolicy TrickleIcePolicy
        {
            // With trickle enabled, local candidates arrive one by one through OnLocalCandidate.
            // The other side must pass each one to AddRemoteCandidate.
            get;
            set;
        }

        /// <summary>
        /// This connection's bundle policy.
        /// The default value is BundlePolicy.Negotiate.
        /// </summary>
        BundlePolicy BundlePolicy
        {
            get;
            set;
        }

        /// <summary>
        /// The connection error.
        /// </summary>
        Error Error
        {
            get;
            set;
        }

        /// <summary>
        /// The state of the connection.
        /// </summary>
        ConnectionState State
        {
            // There is no setter. The state changes inside the connection and is reported through
            // OnStateChange.
            get;
        }

        /// <summary>
        /// The state of the signalling process.
        /// </summary>
        SignallingState SignallingState
        {
            // Read-only. Changes are reported through OnSignallingStateChange.
            get;
        }

        /// <summary>
        /// Gets statistics about the connection.
        /// </summary>
        /// <returns>The statistics.</returns>
        Future<ConnectionStats> GetStats();

        /// <summary>
        /// Triggered when ICE state changes.
        /// </summary>
        event Action1<TConnection> OnIceConnectionStateChange;

        /// <summary>
        /// Triggered when gathering state changes.
        /// </summary>
        event Action1<TConnection> OnGatheringStateChange;

        /// <summary>
        /// Triggered when the external ID changes.
        /// </summary>
        event Action2<string, string> OnExternalIdChange;

        /// <summary>
        /// Triggered when there is a new local description.
        /// </summary>
        event Action2<TConnection, SessionDescription> OnLocalDescription;

        /// <summary>
        /// Triggered when there is a new remote description.
        /// </summary>
        event Action2<TConnection, SessionDescription> OnRemoteDescription;

        /// <summary>
        /// Triggered when there is a new local candidate.
        /// </summary>
        event Action2<TConnection, Candidate> OnLocalCandidate;

        /// <summary>
        /// Triggered when there is a new remote candidate.
        /// </summary>
        event Action2<TConnection, Candidate> OnRemoteCandidate;

        /// <summary>
        /// Triggered when the negotiation state changes.
        /// </summary>
        event Action1<TConnection> OnStateChange;

        /// <summary>
        /// Triggered when the signaling state changes.
        /// </summary>
        event Action1<TConnection> OnSignallingStateChange;

        /// <summary>
        /// The single ICE server to use.
        /// The default value is a list of well-known public STUN servers. This list can change
        /// without notice. Please explicitly specify an ICE server in production.
        /// </summary>
        IceServer IceServer
        {
            // This sets a single server, while IceServers and the Add/Remove methods work with a
            // list. The default public STUN list can change, so set a server explicitly in
            // production.
            get;
            set;
        }

        /// <summary>
        /// The list of ICE servers to use.
        /// The default value is a list of well-known public STUN servers. This list can change
        /// without notice. Please explicitly specify one or more ICE servers in production.
        /// </summary>
        IceServer[] IceServers
        {
            // An array property. Replacing it sets the whole list at once, whereas AddIceServer
            // and RemoveIceServer change one entry at a time.
            get;
            set;
        }

        /// <summary>
        /// Adds an ICE server to the list of servers to use. 
        /// </summary>
        /// <param name="iceServer">The ICE server to add.</param>
        void AddIceServer(IceServer iceServer);

        /// <summary>
        /// Removes an ICE server from the list of servers to use.
        /// </summary>
        /// <param name="iceServer">The ICE server to remove.</param>
        void RemoveIceServer(IceServer iceServer);

        /// <summary>
        /// Adds a list of ICE servers to the list of servers to use.
        /// </summary>
        /// <param name="iceServers">The list of ICE servers to add.</param>
        void AddIceServers(IceServer[] iceServers);

        /// <summary>
        /// Removes a list of ICE servers from the list of servers to use.
        /// </summary>
        /// <param name="iceServers">The list of ICE servers to remove.</param>
        void RemoveIceServers(IceServer[] iceServers);

        /// <summary>
        /// The permanent list of streams belonging to this connection.
        /// </summary>
        TStream[] Streams
        {
            get;
        }

        /// <summary>
        /// True if a local audio track is attached, false otherwise.
        /// </summary>
        bool HasAudio
        {
            // Reflects only an attached local audio track, not what the remote peer sends.
            get;
        }

        /// <summary>
        /// True if a local video track is attached, false otherwise.
        /// </summary>
        bool HasVideo
        {
            get;
        }

        /// <summary>
        /// True if a local data track is attached, false otherwise.
        /// </summary>
        bool HasData
        {
            get;
        }

        /// <summary>
        /// The first audio stream, or null if none.
        /// </summary>
        TAudioStream AudioStream
        {
            // The first entry of AudioStreams, or null when there are none. Check for null before
            // use.
            get;
        }

        /// <summary>
        /// The permanent list of audio streams unambiguously belonging to this connection.
        /// </summary>
        TAudioStream[] AudioStreams
        {
            get;
        }

        /// <summary>
        /// The first video stream, or null if none.
        /// </summary>
        TVideoStream VideoStream
        {
            // Null when there are no video streams. Check for null before use.
            get;
        }

        /// <summary>
        /// The permanent list of video streams unambiguously belonging to this connection.
        /// </summary>
        TVideoStream[] VideoStreams
        {
            get;
        }

        /// <summary>
        /// The first data stream, or null if none.
        /// </summary>
        TDataStream DataStream
        {
            // Null when there are no data streams. Check for null before use.
            get;
        }

        /// <summary>
        /// The permanent list of data streams unambiguously belonging to this connection.
        /// </summary>
        TDataStream[] DataStreams
        {
            get;
        }

        /// <summary>
        /// True to use the legacy timeout mechanism, false to use the new timeout mechanism that
        /// is closer to what WebRTC does.
        /// </summary>
        bool LegacyTimeout
        {
            // This contract states no default, so set it explicitly if the timeout behaviour
            // matters.
            get;
            set;
        }

        /// <summary>
        /// The ICE gathering state.
        /// </summary>
        IceGatheringState GatheringState
        {
            get;
        }

        /// <summary>
        /// The ICE connection state.
        /// </summary>
        IceConnectionState IceConnectionState
        {
            get;
        }

        /// <summary>
        /// Create a local offer. This can be used if the negotiation hasn't started yet or if
        /// an offer was refused and this peer wishes to retry.
        /// </summary>
        /// <returns>A SessionDescription. Throws an exception if the local stream is not set or the connection is already underway.</returns>
        Future<SessionDescription> CreateOffer();

        /// <summary>
        /// Create a local answer. This can be used if an offer was received (OnRemoteDescription.Offer is true)
        /// and this peer wishes to accept.
        /// </summary>
        Future<SessionDescription> CreateAnswer();

        /// <summary>
        /// Adds a remote candidate. Needed when receiving the list of ICE candidates from the other peer.
        /// </summary>
        /// <param name="remoteCandidate">The remote candidate to add.</param>
        /// <returns>The remote candidate that was added (may have changed if last in list).</returns>
        Future<Candidate> AddRemoteCandidate(Candidate remoteCandidate);

        /// <summary>
        /// The local session description.
        /// </summary>
        SessionDescription LocalDescription
        {
            // Read-only here. Change it with SetLocalDescription.
            get;
        }

        /// <summary>
        /// Sets the local session description.
        /// </summary>
        /// <param name="localDescription">The local session description to set.</param>
        /// <returns>The local description.</returns>
        Future<SessionDescription> SetLocalDescription(SessionDescription localDescription);

        /// <summary>
        /// The remote session description.
        /// </summary>
        SessionDescription RemoteDescription
        {
            // Read-only here. Change it with SetRemoteDescription, typically with the description
            // received from the peer.
            get;
        }

        /// <summary>
        /// Sets the remote session description.
        /// </summary>
        /// <param name="remoteDescription">The remote session description to set.</param>
        /// <returns>The remote description.</returns>
        Future<SessionDescription> SetRemoteDescription(SessionDescription remoteDescription);

        /// <summary>
        /// Terminates the connection.
        /// </summary>
        /// <returns>True if no errors, false otherwise.</returns>
        bool Close();
    }
}
