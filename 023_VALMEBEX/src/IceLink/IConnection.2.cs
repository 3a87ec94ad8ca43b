namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Represents a WebRTC connection.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public interface IConnection<TConnection, TStream>
    {
        /// <summary>
        /// Gets or sets the id.
        /// </summary>
        /// <value>
        /// The id.
        /// </value>
        string Id { get; set; }

        /// <summary>
        /// Gets the tie breaker.
        /// </summary>
        /// <value>
        /// The tie breaker.
        /// </value>
        string TieBreaker { get; }

        /// <summary>
        /// Gets or sets the timeout.
        /// </summary>
        /// <value>
        /// The timeout.
        /// </value>
        int Timeout { get; set; }

        /// <summary>
        /// Gets or sets the dead stream timeout.
        /// </summary>
        /// <value>
        /// The dead stream timeout.
        /// </value>
        int DeadStreamTimeout { get; set; }

        /// <summary>
        /// Gets or sets the ICE gather policy.
        /// </summary>
        /// <value>
        /// The ICE gather policy.
        /// </value>
        IceGatherPolicy IceGatherPolicy { get; set; }

        /// <summary>
        /// Gets or sets the trickle ICE policy.
        /// </summary>
        /// <value>
        /// The trickle ICE policy.
        /// </value>
        TrickleIcePolicy TrickleIcePolicy { get; set; }

        /// <summary>
        /// Gets the error.
        /// </summary>
        /// <value>
        /// The error.
        /// </value>
        Error Error { get; }

        /// <summary>
        /// Gets the state.
        /// </summary>
        /// <value>
        /// The state.
        /// </value>
        ConnectionState State { get; }

        /// <summary>
        /// Gets the signalling state.
        /// </summary>
        /// <value>
        /// The signalling state.
        /// </value>
        SignallingState SignallingState { get; }

        /// <summary>
        /// Gets the stats.
        /// </summary>
        /// <returns>The stats.</returns>
        Future<ConnectionStats> GetStats();

        /// <summary>
        /// Occurs when the local description is ready.
        /// </summary>
        event Action2<TConnection, SessionDescription> OnLocalDescription;

        /// <summary>
        /// Occurs when the remote description is ready.
        /// </summary>
        event Action2<TConnection, SessionDescription> OnRemoteDescription;

        /// <summary>
        /// Occurs when a new local candidate is ready.
        /// </summary>
        event Action2<TConnection, Candidate> OnLocalCandidate;

        /// <summary>
        /// Occurs when a new remote candidate is ready.
        /// </summary>
        event Action2<TConnection, Candidate> OnRemoteCandidate;

        /// <summary>
        /// Occurs when the state changes.
        /// </summary>
        event Action1<TConnection> OnStateChange;

        /// <summary>
        /// Occurs when the signalling state changes.
        /// </summary>
        event Action1<TConnection> OnSignallingStateChange;

        /// <summary>
        /// Gets or sets the ICE server.
        /// </summary>
        /// <value>
        /// The ICE server.
        /// </value>
        IceServer IceServer { get; set; }
        
        /// <summary>
        /// Gets or sets the ICE servers.
        /// </summary>
        /// <value>
        /// The ICE servers.
        /// </value>
        IceServer[] IceServers { get; set; }

        /// <summary>
        /// Adds the ice server.
        /// </summary>
        /// <param name="iceServer">The ice server.</param>
        void AddIceServer(IceServer iceServer);

        /// <summary>
        /// Removes the ice server.
        /// </summary>
        /// <param name="iceServer">The ice server.</param>
        void RemoveIceServer(IceServer iceServer);

        /// <summary>
        /// Adds the ice servers.
        /// </summary>
        /// <param name="iceServers">The ICE servers.</param>
        void AddIceServers(IceServer[] iceServers);

        /// <summary>
        /// Removes the ice servers.
        /// </summary>
        /// <param name="iceServers">The ICE servers.</param>
        void RemoveIceServers(IceServer[] iceServers);

        /// <summary>
        /// Gets the streams.
        /// </summary>
        /// <value>
        /// The streams.
        /// </value>
        TStream[] Streams { get; }

        /// <summary>
        /// Creates an offer.
        /// </summary>
        /// <returns>The offer session description.</returns>
        Future<SessionDescription> CreateOffer();

        /// <summary>
        /// Creates an answer.
        /// </summary>
        /// <returns>The answer session description.</returns>
        Future<SessionDescription> CreateAnswer();

        /// <summary>
        /// Adds the remote candidate.
        /// </summary>
        /// <param name="remoteCandidate">The remote candidate.</param>
        /// <returns>The redundant candidate (if a lesser priority candidate with the
        /// same IP:Port combination has already been added, otherwise <c>null</c>).</returns>
        Future<Candidate> AddRemoteCandidate(Candidate remoteCandidate);

        /// <summary>
        /// Gets the local description.
        /// </summary>
        /// <value>
        /// The local description.
        /// </value>
        SessionDescription LocalDescription { get; }

        /// <summary>
        /// Sets the local description.
        /// </summary>
        /// <param name="localDescription">The local description.</param>
        /// <returns>The local description.</returns>
        Future<SessionDescription> SetLocalDescription(SessionDescription localDescription);

        /// <summary>
        /// Gets the remote description.
        /// </summary>
        /// <value>
        /// The remote description.
        /// </value>
        SessionDescription RemoteDescription { get; }

        /// <summary>
        /// Sets the remote description.
        /// </summary>
        /// <param name="remoteDescription">The remote description.</param>
        /// <returns>The remote description.</returns>
        Future<SessionDescription> SetRemoteDescription(SessionDescription remoteDescription);

        /// <summary>
        /// Closes the connection.
        /// </summary>
        void Close();
    }
}
