using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using VALMEBEX.IceLink.Sdp;

namespace VALMEBEX.IceLink {
	/// <summary>
	/// Represents the abstract base for connection implementations.
	/// </summary>
	/// <typeparam name="TConnection">The connection type.</typeparam>
	/// <typeparam name="TStream">The stream type.</typeparam>
	[ComVisible(true)]
	public abstract class ConnectionBase<TConnection, TStream> : Dynamic, IConnection<TConnection, TStream>
		where TConnection : ConnectionBase<TConnection, TStream>
        where TStream : StreamBase {

		/// <summary>
		/// A lock used to synchronize access to connection members. External code may use this lock for coordinated sequences of
        /// member access.
		/// </summary>
        protected object ConnectionLock = new object();

        /// <summary>
		/// Gets or sets the ID.
		/// </summary>
		public string Id { get; set; }

        /// <summary>
		/// Gets the internal ID.
		/// </summary>
        internal string InternalId { get; private set; }

        /// <summary>
		/// Gets the streams.
		/// </summary>
		public abstract TStream[] Streams { get; }

        /// <summary>
        /// Gets the tie breaker used for determining ICE agent roles.
        /// </summary>
        public string TieBreaker { get; private set; }

		/// <summary>
		/// Gets the error (if State is Failed).
		/// </summary>
		public Error Error { get; protected set; }

        /// <summary>
		/// Gets or sets the timeout in milliseconds.
		/// </summary>
		public int Timeout { get; set; }

        /// <summary>
		/// Gets or sets the dead stream timeout in milliseconds.
		/// </summary>
		public int DeadStreamTimeout { get; set; }

        private ConnectionState _State;

        /// <summary>
        /// True for any of the four end states; used to drop remote candidates that arrive once the
        /// connection is ending.
        /// </summary>
        internal bool IsInTerminatingOrTerminatedState {
            get { return State == ConnectionState.Closed || State == ConnectionState.Closing || State == ConnectionState.Failed || State == ConnectionState.Failing; }
        }

        /// <summary>
        /// Gets the state.
        /// </summary>
        public ConnectionState State {
            get {
                return _State;
            }
            // State changes run under ConnectionLock, and handlers are raised inside the lock, so
            // a handler that blocks on another thread holding this lock can deadlock.
            protected set {
                lock (ConnectionLock) {
                    if (_State != value) {
                        // Cannot transition from Failing or Failed to Closing or Closed.
                        if (value == ConnectionState.Closed || value == ConnectionState.Closing) {
                            // Failing and Failed win over a close: once failure starts, a Close
                            // request is logged and ignored.
                            if (_State == ConnectionState.Failing || _State == ConnectionState.Failed) {
                                Log.Debug(string.Format("Connection {0} is currently in the {1} state. Will not transition to {2} state.", Id, (_State == ConnectionState.Failing ? "Failing" : "Failed"), value.ToString()));
                                return;
                            }
                        }

                        // If transitioning to closed, use closing first.
                        if (value == ConnectionState.Closed) {
                            // Closed is always preceded by a Closing notification, so listeners
                            // see Closing, then Closed, even when Closed is set directly.
                            if (_State != ConnectionState.Closing) {
                                Log.Info(string.Format("Setting Connection state to Closing for Connection {0}.", Id, value.ToString()));
                                _State = ConnectionState.Closing;
                                RaiseStateChange(); 
                            }
                        }

                        // If transitioning to failed, use failing first.
                        else if (value == ConnectionState.Failed) {
                            // Failed is preceded by Failing unless the connection is already
                            // Closing or Failing; a default internal error is filled in so Error
                            // is never null once Failed is reached by this path.
                            if (_State != ConnectionState.Closing && _State != ConnectionState.Failing) {
                                if (Error == null) {
                                    Error = new Error(ErrorCode.ConnectionInternalError);
                                }
                                Log.Info(string.Format("Setting Connection state to Failing for Connection {0}.", Id, value.ToString()));
                                _State = ConnectionState.Failing;
                                RaiseStateChange(); 
                            }
                        }

                        Log.Info(string.Format("Setting Connection state to {1} for Connection {0}.", Id, value.ToString()));
                        
                        _State = value;
                        RaiseStateChange();

                        // Runs after the change event, so listeners see the new state before
                        // queued candidates are flushed on Connecting.
                        ProcessStateChange();
                    }
                }
            }
        }

        private void RaiseStateChange() {
            var onStateChange = OnStateChange;

            if (onStateChange != null) {
                onStateChange(Instance);
            }
        }

        /// <summary>
        /// Event that fires when the connection local session description has been changed.
        /// </summary>
        public event Action2<TConnection, SessionDescription> OnLocalDescription;

        /// <summary>
        /// Event that fires when the connection remote session description has been changed.
        /// </summary>
        public event Action2<TConnection, SessionDescription> OnRemoteDescription;

        /// <summary>
        /// Event that fires when a local candidate is available.
        /// </summary>
        public event Action2<TConnection, Candidate> OnLocalCandidate;

        /// <summary>
        /// Event that fires when a remote candidate is available.
        /// </summary>
        public event Action2<TConnection, Candidate> OnRemoteCandidate;

        /// <summary>
        /// Event that fires when the connection state has changed.
        /// </summary>
        public event Action1<TConnection> OnStateChange;

        private void RaiseLocalDescription(SessionDescription localDescription) {
            var onLocalDescription = OnLocalDescription;

            if (onLocalDescription != null) {
                onLocalDescription(Instance, localDescription);
            }
        }

        private void RaiseRemoteDescription(SessionDescription remoteDescription) {
            var onRemoteDescription = OnRemoteDescription;

            if (onRemoteDescription != null) {
                onRemoteDescription(Instance, remoteDescription);
            }
        }

        /// <summary>
        /// Raises a local candidate.
        /// </summary>
        /// <param name="localCandidate">The local candidate.</param>
        protected void RaiseLocalCandidate(Candidate localCandidate) {
            var onLocalCandidate = OnLocalCandidate;

            if (onLocalCandidate != null && localCandidate.Dispatched == false) {
                onLocalCandidate(Instance, localCandidate);
            }

            Log.Debug(string.Format("Local candidate for stream {0}:\r\n{1}", localCandidate.SdpMediaIndex.ToString(), localCandidate.SdpCandidateAttribute.ToString()));
        }

        private void RaiseRemoteCandidate(Candidate remoteCandidate) {
            var onRemoteCandidate = OnRemoteCandidate;

            if (onRemoteCandidate != null) {
                onRemoteCandidate(Instance, remoteCandidate);
            }

            Log.Debug(string.Format("Remote candidate for stream {0}:\r\n{1}", remoteCandidate.SdpMediaIndex.ToString(), remoteCandidate.SdpCandidateAttribute.ToString()));
        }

        IceServerCollection _IceServers = new IceServerCollection();

        /// <summary>
        /// Initializes a new instance of the <see cref="ConnectionBase{TConnection, TStream}" /> class.
        /// </summary>
        public ConnectionBase() {
            // Initialize properties.
            Id = Guid.NewGuid().ToString().Replace("-", "");
            InternalId = Guid.NewGuid().ToString().Replace("-", "");
            TieBreaker = Guid.NewGuid().ToString().Replace("-", "");
            // Assigning through the property, not the field, raises a state change while the
            // object is still being built; handlers cannot be attached yet, so the event is a
            // no-op here.
            State = ConnectionState.New;
            Timeout = 30000; //in milliseconds
            DeadStreamTimeout = 15000; //in milliseconds
            IceGatherPolicy = IceGatherPolicy.All;
            TrickleIcePolicy = TrickleIcePolicy.FullTrickle;
        }

        /// <summary>
        /// Gets or sets the resolved STUN and TURN servers.
        /// </summary>
        /// <returns>The STUN and TURN settings.</returns>
        public IceServer[] IceServers {
            get {
                return _IceServers.Values;
            }
            set {
                _IceServers.Replace(value);
            }
        }

        /// <summary>
        /// Gets or sets a single STUN or TURN server.  Set to null to remove all STUN and TURN servers.
        /// </summary>
        public IceServer IceServer {
            get {
                return _IceServers.Value;
            }
            set {
                _IceServers.Value = value;
            }
        }

        /// <summary>
        /// Adds an ICE server.
        /// </summary>
        /// <param name="iceServer">The ICE server to add.</param>
        public void AddIceServer(IceServer iceServer) {
            _IceServers.Add(iceServer);
        }

        /// <summary>
        /// Removes an ICE server.
        /// </summary>
        /// <param name="iceServer">The ICE server to remove.</param>
        public void RemoveIceServer(IceServer iceServer) {
            _IceServers.Remove(iceServer);
        }

        /// <summary>
        /// Adds multiple ICE servers.
        /// </summary>
        /// <param name="iceServers">The ICE servers to add.</param>
        public void AddIceServers(IceServer[] iceServers) {
            _IceServers.AddMany(iceServers);
        }

        /// <summary>
        /// Removes multiple ICE servers.
        /// </summary>
        /// <param name="iceServers">The ICE servers to remove.</param>
        public void RemoveIceServers(IceServer[] iceServers) {
            _IceServers.RemoveMany(iceServers);
        }

		/// <summary>
		/// Gets the resulting statistics.
		/// </summary>
		public abstract Future<ConnectionStats> GetStats();

        /// <summary>
        /// Gets or sets the IceLink ICE gather policy.
        /// </summary>
        /// <returns>The ICE gather policy.</returns>
        public IceGatherPolicy IceGatherPolicy { get; set; }

		bool _UseTrickleIce = true;

        /// <summary>
        /// Gets or sets whether to use trickle ICE.
        /// </summary>
        /// <returns>Whether to use trickle ICE.</returns>
        internal bool UseTrickleIce {
            get { return _UseTrickleIce; }
            set {
                _UseTrickleIce = value;
            }
        }

        TrickleIcePolicy _TrickleIcePolicy = TrickleIcePolicy.FullTrickle;

        /// <summary>
        /// Gets or sets the IceLink Trickle ICE policy.
        /// </summary>
        /// <returns>The Trickle ICE policy.</returns>
        public TrickleIcePolicy TrickleIcePolicy {
            get {
                return _TrickleIcePolicy;
            }
            set {
                _TrickleIcePolicy = value;

                // Full trickle enables trickling at once; half trickle starts disabled and is
                // switched on later only if every remote stream advertises support.
                if (value == TrickleIcePolicy.FullTrickle) {
                    UseTrickleIce = true;
                }
                else if (value == TrickleIcePolicy.NotSupported) {
                    UseTrickleIce = false;
                }
                else if (value == TrickleIcePolicy.HalfTrickle) {
                    UseTrickleIce = false;
                }
            }
        }

        /// <summary>
        /// Creates an offer. This call will initialize any local STUN and TURN sessions, and call the appropriate architecture
        /// to set and resolve appropriate local candidates.
		/// This member is also available asynchronously.
        /// </summary>
        public Future<SessionDescription> CreateOffer() {
            Promise<SessionDescription> promise = new Promise<SessionDescription>();
            // Exceptions thrown synchronously by the implementation are turned into a rejected
            // future, so callers only need to handle the future.
            try {
                DoCreateOffer(promise);
            }
            catch (System.Exception ex) {
                promise.Reject(ex);
            }

            return promise;
        }

        /// <summary>
        /// Creates an offer and completes the promise with it.
        /// </summary>
        /// <param name="promise">The promise that should be used for completing this method.</param>
        /// <returns>Whether the operation would have completed synchronously.</returns>
        protected abstract bool DoCreateOffer(Promise<SessionDescription> promise);

        /// <summary>
        /// Creates an answer. The initial local and remote session descriptions need to exist in this call.
		/// This member is also available asynchronously.
        /// </summary>
        public Future<SessionDescription> CreateAnswer() {
			Promise<SessionDescription> promise = new Promise<SessionDescription>();
			try {
				DoCreateAnswer (promise);
			}
			catch (Exception ex) {
				promise.Reject(ex);
			}

			return promise;
        }

        /// <summary>
        /// Creates an answer and completes the promise with it.
        /// </summary>
        /// <param name="promise">The promise that should be used for completing this method.</param>
        protected abstract void DoCreateAnswer(Promise<SessionDescription> promise);

        /// <summary>
        /// Adds a remote candidate.
		/// This member is also available asynchronously.
        /// </summary>
        /// <param name="remoteCandidate">The remote candidate.</param>
        public Future<Candidate> AddRemoteCandidate(Candidate remoteCandidate) {
            var promise = new RemoteCandidatePromise(remoteCandidate);

            // Candidates that arrive before the connection is connecting are held and replayed
            // when the state reaches Connecting.
            lock (ConnectionLock) {
            if (State == ConnectionState.New || State == ConnectionState.Initializing) {
                EarlyRemoteCandidatePromises.Add(promise);

                // It is possible that the add remote candidate call sets the state to something other than new/initializing, so clear the early dependency promises if it does.
                if (State != ConnectionState.New && State != ConnectionState.Initializing) {
                    EarlyRemoteCandidatePromises.Clear();
                    AddRemoteCandidatePromise(promise);
                }
            }
            else if (!IsInTerminatingOrTerminatedState) {
                AddRemoteCandidatePromise(promise);
            }
            }

            return promise;
        }

        List<RemoteCandidatePromise> EarlyRemoteCandidatePromises = new List<RemoteCandidatePromise>();

        /// <summary>
        /// Raises the remote candidate event before handing it to the implementation; any throw
        /// rejects only this candidate's promise.
        /// </summary>
        void AddRemoteCandidatePromise(RemoteCandidatePromise remoteCandidatePromise) {
            try {
                RaiseRemoteCandidate(remoteCandidatePromise.RemoteCandidate);
                DoAddRemoteCandidate(remoteCandidatePromise, remoteCandidatePromise.RemoteCandidate);
            }
            catch (System.Exception ex) {
                remoteCandidatePromise.Reject(ex);
            }
        }
        
        /// <summary>
        /// Adds a remote candidate and completes the promise when done.
        /// </summary>
        /// <param name="promise">The promise to complete when the add has finished.</param>
        /// <param name="remoteCandidate">The remote candidate.</param>
        protected abstract void DoAddRemoteCandidate(Promise<Candidate> promise, Candidate remoteCandidate);

        /// <summary>
        /// Gets the local session description.
        /// </summary>
        public abstract SessionDescription LocalDescription { get; }

        /// <summary>
        /// Sets the local description.
		/// This member is also available asynchronously.
        /// </summary>
        /// <param name="localDescription">The local description.</param>
        public Future<SessionDescription> SetLocalDescription(SessionDescription localDescription) {
			Promise<SessionDescription> promise = new Promise<SessionDescription>();

			try {
				RaiseLocalDescription(localDescription);
				DoSetLocalDescription(promise, localDescription);
			}
			catch (Exception ex) {
				promise.Reject(ex);
			}

			return promise;
        }

        /// <summary>
        /// Sets the local description and completes the promise when done.
        /// </summary>
        /// <param name="promise">The promise to complete when the set has completed.</param>
        /// <param name="localDescription">The local description.</param>
        protected abstract void DoSetLocalDescription(Promise<SessionDescription> promise, SessionDescription localDescription);

        /// <summary>
        /// Gets the remote session description.
        /// </summary>
        public abstract SessionDescription RemoteDescription { get; }

        /// <summary>
        /// Sets the remote description.
		/// This member is also available asynchronously.
        /// </summary>
        /// <param name="remoteDescription">The remote description.</param>
        public Future<SessionDescription> SetRemoteDescription(SessionDescription remoteDescription) {
			Promise<SessionDescription> promise = new Promise<SessionDescription>();

			try {
				// The description event fires before validation, so listeners also see
				// descriptions that are then rejected.
				RaiseRemoteDescription(remoteDescription);

				if (VerifySessionIdAndVersion(promise, remoteDescription)) {
					DoSetRemoteDescription(promise, remoteDescription);
				}
			}
			catch (Exception ex) {
				promise.Reject(ex);
			}

			return promise;
        }

        /// <summary>
        /// Sets the remote description and completes the promise when done.
        /// </summary>
        /// <param name="promise">The promise to complete when the set has completed.</param>
        /// <param name="remoteDescription">The remote description.</param>
        protected abstract void DoSetRemoteDescription(Promise<SessionDescription> promise, SessionDescription remoteDescription);

        /// <summary>
        /// With no current remote description any description is accepted. Otherwise the session id
        /// must match and the version must strictly increase: current version 2 accepts 3 but
        /// rejects 2 or 1.
        /// </summary>
        private bool VerifySessionIdAndVersion(Promise<SessionDescription> promise, SessionDescription remoteDescription) {
            if (RemoteDescription != null) {
                var currentId = RemoteDescription.SessionId;
                var newId = remoteDescription.SessionId;
                var currentVersion = RemoteDescription.SessionVersion;
                var newVersion = remoteDescription.SessionVersion;

                // If the id changed, then the client is indicating support for session id and version usage, but has not
                // kept them consistent across multiple descriptions.
                if (currentId != newId) {
                    promise.Reject(new System.Exception(string.Format("Received new remote description with session id {0} and session version {1}, but current remote description has id {2} and version {3}. Cannot set remote description.",
                        newId.ToString(), newVersion.ToString(), currentId.ToString(), currentVersion.ToString())));
                    return false;
                }

                // If the id did not change, then the version number is significant, and must be incremented if the
                // description is different.
                if (currentVersion >= newVersion) {
                    promise.Reject(new System.Exception(string.Format("Received new remote description with session id {0} and session version {1}, but current remote description has id {2} and version {3}. Cannot set remote description.",
                        newId.ToString(), newVersion.ToString(), currentId.ToString(), currentVersion.ToString())));
                    return false;
                }

                // The session id and version is newer than the old session id and version, so continue using it.
            }

            return true;
        }

        /// <summary>
        /// Closes the connection.
        /// </summary>
        public abstract void Close();

        internal virtual void ProcessStateChange() {
            if (State == ConnectionState.Connecting) {
                // Replays candidates queued while New or Initializing, in arrival order, then
                // clears them so each is applied once.
                foreach (var earlyDependencyPromise in EarlyRemoteCandidatePromises) {
                    AddRemoteCandidatePromise(earlyDependencyPromise);
                }
                EarlyRemoteCandidatePromises.Clear();

                // Local candidates held back before connecting are sent only after the queued
                // remote ones are applied.
                DoSendCachedLocalCandidates();
            }
        }

        /// <summary>
        /// Sends the local candidates that were cached before connecting.
        /// </summary>
        protected abstract void DoSendCachedLocalCandidates();

        private SignallingState _SignallingState;

        /// <summary>
        /// Gets the signalling state.
        /// </summary>
        public SignallingState SignallingState {
            // Read under the same lock as the setter, so a read never interleaves with a change
            // and its event.
            get {
                lock (ConnectionLock) {
                    return _SignallingState;
                }
            }
            protected set {
                lock (ConnectionLock) {
                    if (_SignallingState != value) {
                        _SignallingState = value;

                        // Copied to a local first so a handler removed on another thread cannot
                        // cause a null call between check and invoke.
                        var onSignallingStateChange = OnSignallingStateChange;
                        if (onSignallingStateChange != null) {
                            onSignallingStateChange(Instance);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Event that fires when the signalling state has changed.
        /// </summary>
        public event Action1<TConnection> OnSignallingStateChange;

        /// <summary>
        /// Gets the descendent instance.
        /// </summary>
        protected abstract TConnection Instance { get; }

        /// <summary>
        /// Processes the specified session description.
        /// </summary>
        /// <param name="description">The session description.</param>
        /// <param name="isLocalDescription">Whether the description is a local description.</param>
        protected Error ProcessDescription(SessionDescription description, bool isLocalDescription) {
            // The whole description is validated and applied under ConnectionLock, so streams are
            // never updated from two descriptions at once.
            lock (ConnectionLock) {
                var sdpMessage = description.SdpMessage;

                if (sdpMessage == null) {
                    // This error code is used for an empty remote description too.
                    return new Error(ErrorCode.LocalDescriptionError, new System.Exception(string.Format("{0} session description is empty.", isLocalDescription ? "Local" : "Remote")));
                }

                var localStreams = Streams;
                if (localStreams == null || localStreams.Length == 0) {
                    return new Error(ErrorCode.ConnectionInvalidArchitecture, new System.Exception("At least one local stream is required for the connection to conduct signalling exchange."));
                }

                var mediaDescriptions = sdpMessage.MediaDescriptions;
                if (mediaDescriptions == null || mediaDescriptions.Length == 0) {
                    return new Error(ErrorCode.ConnectionInvalidArchitecture, new System.Exception("At least one media description is required for the connection to conduct signalling exchange."));
                }

                var localStreamCount = localStreams.Length;
                var mediaDescriptionCount = mediaDescriptions.Length;
                // Streams and media descriptions are paired by index, so their counts must be
                // equal and their order must match.
                if (localStreamCount != mediaDescriptionCount) {
                    return new Error(ErrorCode.ConnectionInvalidArchitecture, new System.Exception(string.Format("There is a mismatch between the number of local streams ({0}) and the number of media descriptions ({1}).", localStreamCount.ToString(), mediaDescriptionCount.ToString())));
                }

                bool remoteSupportsTrickleIce = true;
                bool currentRemoteSupportsTrickleIce = false;
                for (int i = 0; i < localStreams.Length; i++) {
                    var stream = localStreams[i];
                    var streamSdpMediaDescription = mediaDescriptions[i];

                    var streamSdpMediaType = MediaType.ToStreamType(streamSdpMediaDescription.Media.MediaType);
                    // Each pair must have the same media type, e.g. stream 0 audio needs media
                    // description 0 audio.
                    if (stream.Type != streamSdpMediaType) {
                        return new Error(ErrorCode.ConnectionStreamArchitectureInvalid, new System.Exception(string.Format("There is a media type mismatch between the local stream at index {0} ({1}) and the media description at index {0} ({2}).", i.ToString(), stream.Type.ToString(), streamSdpMediaType.ToString())));
                    }

                    // Connection-level processing runs before the stream's own, and an error from
                    // either stops the loop, leaving earlier streams already updated.
                    var connectionDescriptionError = ProcessSdpMediaDescription(stream, streamSdpMediaDescription, i, isLocalDescription, description.Renegotiation);
                    if (connectionDescriptionError != null) {
                        return connectionDescriptionError;
                    }

                    var streamDescriptionError = stream.ProcessSdpMediaDescription(sdpMessage, streamSdpMediaDescription, isLocalDescription, description.IsOffer, description.Renegotiation);
                    if (streamDescriptionError != null) {
                        return streamDescriptionError;
                    }

                    currentRemoteSupportsTrickleIce = stream.RemoteSupportsTrickleIce;
                    // Trickle support is only assumed when every stream reports it; one stream
                    // without it turns the result false.
                    remoteSupportsTrickleIce &= currentRemoteSupportsTrickleIce;
                }

                var isRemoteDescription = !isLocalDescription;
                // Only a remote description under half trickle changes trickle use; the log line
                // is written even when the peer turns out not to support it.
                if (isRemoteDescription && TrickleIcePolicy == TrickleIcePolicy.HalfTrickle) {
                    Log.Debug(string.Format("Peer supports Trickle-Ice. Trickle Ice will be enabled in all subsequent communications with the peer for the lifetime of connection {0}.", Id));
                    UseTrickleIce = remoteSupportsTrickleIce;
                }
            }

            return null;
        }

        /// <summary>
        /// Processes a single SDP media description for the given stream.
        /// </summary>
        /// <param name="stream">The stream.</param>
        /// <param name="sdpMediaDescription">The SDP media description.</param>
        /// <param name="sdpMediaIndex">The SDP media index.</param>
        /// <param name="isLocalDescription">Whether the description is a local description.</param>
        /// <param name="isRenegotiation">Whether the description is a renegotiation.</param>
        protected abstract Error ProcessSdpMediaDescription(TStream stream, MediaDescription sdpMediaDescription, int sdpMediaIndex, bool isLocalDescription, bool isRenegotiation);
	}
}
