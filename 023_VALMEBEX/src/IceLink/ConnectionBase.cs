using System;
using System.Threading;
using System.Collections.Generic;

namespace VALMEBEX.IceLink {
	/// <summary>
	/// Represents a collection of streams and associated network resources.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public abstract class ConnectionBase<TConnection, TStream, TAudioStream, TVideoStream, TDataStream, TDataChannel> : Dynamic, IConnection<TConnection, TStream, TAudioStream, TVideoStream, TDataStream>
		where TConnection : ConnectionBase<TConnection, TStream, TAudioStream, TVideoStream, TDataStream, TDataChannel>
		where TStream : StreamBase
		where TAudioStream : TStream, IAudioStream
		where TVideoStream : TStream, IVideoStream
		where TDataStream : TStream, IDataStream<TDataChannel>
		where TDataChannel : IDataChannel<TDataChannel> {

		private string _Id = Utility.GenerateId();
		private string _ExternalId;

		private BundlePolicy _BundlePolicy = BundlePolicy.MaxCompatibility;

		private Promise<object> _Connected = new Promise<object>();
		private Promise<object> _Closed = new Promise<object>();
		private Promise<object> _Failed = new Promise<object>();

		private IceServerCollection _IceServers = new IceServerCollection();

		private List<RemoteCandidatePromise> EarlyRemoteCandidatePromises = new List<RemoteCandidatePromise>();

		private ConnectionStateMachine _StateMachine;

		private bool _UseTrickleIce = true;

		private TrickleIcePolicy _TrickleIcePolicy = TrickleIcePolicy.FullTrickle;

		private SignallingState _SignallingState = SignallingState.New;

		/// <summary>
		/// The lock shared by the connection and its streams.
		/// </summary>
		protected internal object ConnectionLock;

		/// <summary>
		/// Initializes a new instance of the connection.
		/// </summary>
		/// <param name="sharedLock">The lock shared by the connection and its streams.</param>
		public ConnectionBase(object sharedLock) {
			// The same lock object is passed to the streams, so connection and stream state
			// changes are serialized together.
			ConnectionLock = sharedLock;
			LegacyTimeout = true;
			TieBreaker = Utility.GenerateId();
			// Timeout and DeadStreamTimeout are in milliseconds.
			Timeout = 30000;
			DeadStreamTimeout = 15000;
			IceGatherPolicy = IceGatherPolicy.All;
			TrickleIcePolicy = TrickleIcePolicy.FullTrickle;
			_StateMachine = new ConnectionStateMachine();
		}

		/// <summary>
		/// Gets the typed instance of this connection.
		/// </summary>
		protected abstract TConnection Instance { get; }

		/// <summary>
		/// Closes the connection.
		/// </summary>
		/// <returns></returns>
		public abstract bool Close();

		/// <summary>
		/// SHOULD ONLY BE EXPOSED TO PLATFORMS THAT DON'T SUPPORT READ-ONLY DICTIONARY PROPERTIES.
		/// Gets or sets the ICE servers associated with the connection. The connection will attempt
		/// to reflect off these servers during the connection's gathering phase in order to discover
		/// alternate transport addresses for each connection candidate. If no ICE servers are supplied, 
		/// only the host transport addresses will be gathered.
		/// </summary>
		public IceServer[] IceServers {
			get {
				return _IceServers.Values;
			}
			set {
				_IceServers.Replace(value);
			}
		}

		/// <summary>
		/// SHOULD ONLY BE EXPOSED TO PLATFORMS THAT DON'T SUPPORT OVERLOADED METHODS.
		/// Gets or sets the ICE server associated with the connection. The connection will attempt
		/// to reflect off this server during the connection's gathering phase in order to discover
		/// alternate transport addresses for each connection candidate. If no ICE server is supplied, 
		/// only the host transport addresses will be gathered.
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
		/// SHOULD ONLY BE USED BY PLATFORMS THAT DON'T SUPPORT OVERLOADED METHODS.
		/// Adds the given ICE server to the collection of the connection's ICE servers.
		/// </summary>
		/// <param name="iceServer"></param>
		public void AddIceServer(IceServer iceServer) {
			_IceServers.Add(iceServer);
		}
		
		/// <summary>
		/// SHOULD ONLY BE USED BY PLATFORMS THAT DON'T SUPPORT OVERLOADED METHODS.
		/// Removes the given ICE server to the collection of the connection's ICE servers.
		/// </summary>
		/// <param name="iceServer"></param>
		public void RemoveIceServer(IceServer iceServer) {
			_IceServers.Remove(iceServer);
		}

		/// <summary>
		/// SHOULD ONLY BE USED BY PLATFORMS THAT DON'T SUPPORT OVERLOADED METHODS.
		/// Adds the given ICE servers to the collection of the connection's ICE servers.
		/// </summary>
		/// <param name="iceServers"></param>
		public void AddIceServers(IceServer[] iceServers) {
			_IceServers.AddMany(iceServers);
		}
		
		/// <summary>
		/// SHOULD ONLY BE USED BY PLATFORMS THAT DON'T SUPPORT OVERLOADED METHODS.
		/// Removes the given ICE servers from the collection of the connection's ICE servers.
		/// </summary>
		/// <param name="iceServers"></param>
		public void RemoveIceServers(IceServer[] iceServers) {
			_IceServers.RemoveMany(iceServers);
		}

		/// <summary>
		/// Gets the generated identifier of the connection.
		/// </summary>
		public string Id {
			get { return _Id; }
		}

		/// <summary>
		/// Gets the generated canonical name of the connection.
		/// </summary>
		[Obsolete]
		public String CanonicalName {
			get {
				Log.Warn("Getting the value of Connection.CanonicalName is deprecated. Get the value of MediaStream.LocalCanonicalName instead.");
				return GetConnectionWideCanonicalName();
			}
		}

		/// <summary>
		/// Returns the first audio or video stream in stream order rather than searching for audio
		/// first, so a video stream listed before an audio stream wins. Falls back to the
		/// connection Id when neither is present.
		/// </summary>
		protected internal string GetConnectionWideCanonicalName() {
			foreach (TStream stream in Streams) {
				//fetch a canonical name (prefer audio)
				if (stream.Type == StreamType.Audio) {
					return (stream as MediaStreamBase).LocalCanonicalName;
				}
				if (stream.Type == StreamType.Video) {
					return (stream as MediaStreamBase).LocalCanonicalName;
				}
			}
			return Id;
		}

		/// <summary>
		/// Gets or set the external identifier of the connection.
		/// </summary>
		public string ExternalId {
			get {
				return _ExternalId;
			}
			set {
				string oldValue = _ExternalId;
				// The handler fires only on a real change and receives the connection Id and the
				// old value; the new value is read from ExternalId.
				if (oldValue != value) {
					_ExternalId = value;

					//raise the external id change
					var onExternalIdChange = OnExternalIdChange;
					if (onExternalIdChange != null) {
						try {
							onExternalIdChange(Id, oldValue);
						}
						catch (Exception ex) {
							Log.Error(String.Format("Exception occurred while raising external ID change to the application code for connection {0}.", Id), ex);
						}
					}
				}
			}
		}

		/// <summary>
		/// Raised when the external identifier of the connection is changed.
		/// </summary>
		public event Action2<string, string> OnExternalIdChange;

		/// <summary>
		/// Gets or sets the tie-breaker.
		/// </summary>
		public string TieBreaker { get; set; }

		/// <summary>
		/// Gets or sets the bundle policy. Defaults to MaxCompatibility.
		/// </summary>
		public BundlePolicy BundlePolicy {
			get {
				return _BundlePolicy;
			}
			set {
				// Balanced is rejected before any field changes, so a failed set leaves the
				// previous policy in place.
				lock (ConnectionLock) {
					if (value == VALMEBEX.IceLink.BundlePolicy.Balanced) {
						throw new Exception("Balanced stream bundling is currently not supported.");
					}
					_BundlePolicy = value;
					UpdateBundlePolicy(value);
				}
			}
		}

		protected internal virtual void UpdateBundlePolicy(BundlePolicy policy) {
		}

		/// <summary>
		/// Gets or sets a value indicating whether to use legacy connection timeout behavior.
		/// Defaults to true if not provided. Legacy connection timeout behavior timed-out the
		/// connection as soon as all the streams of the connection were in the connected state.
		/// However, this behavior does not consider ICE consent freshness checks timing-out the
		/// connection when the peer misbehaved. Ordinarily, this should timeout the connection
		/// very quickly, however some media servers have a delay when changing the destination
		/// for outgoing media. In this case, we set legacy timeout to false which oridinarily starts
		/// a timer once all the streams of the connection are in the connected state and if they ever
		/// move into the inactive state after that would terminate the connection (end with the closed
		/// state or the failed state depending on the reason for termination). If you specify your
		/// own timeout it is oridinarily best to set this property to false, otherwise the timeout you
		/// specify will only be honored until all streams on the connection reach the connected state.
		/// </summary>
		public bool LegacyTimeout { get; set; }

		/// <summary>
		/// Gets or sets the connection timeout, in milliseconds (time from the beginning of ICE connectivity 
		/// checking to all streams being connected). If this timeout is reached, the connection will fail. 
		/// The default timeout is 30 seconds (30,000 milliseconds) on all platforms.
		/// </summary>
		public int Timeout { get; set; }

		/// <summary>
		/// Gets or sets the dead stream timeout, in milliseconds (time from all streams being initially
		/// connected to the ICE consent freshness checks failing). If a stream was connected, but then the
		/// peer incorrectly sets the ICE candidate the connection will fail. The default timeout is 15 seconds 
		/// (15,000 milliseconds) on all platforms.
		/// </summary>
		public int DeadStreamTimeout { get; set; }

		/// <summary>
		/// The ICE gather policy. Defaults to IceGatherPolicy.All.
		/// </summary>
		public IceGatherPolicy IceGatherPolicy { get; set; }

		/// <summary>
		/// Gets the event triggered when the connection is connected.
		/// </summary>
		public Future<object> Connected {
			get {
				return _Connected;
			}
		}

		/// <summary>
		/// Gets the event triggered when the connection is closed.
		/// </summary>
		public Future<object> Closed {
			get {
				return _Closed;
			}
		}

		/// <summary>
		/// Gets the event triggered when the connection fails.
		/// </summary>
		public Future<object> Failed {
			get {
				return _Failed;
			}
		}

		/// <summary>
		/// Gets the error associated with the connection.
		/// </summary>
		public Error Error { get; set; }

		/// <summary>
		/// Gets a value indicating whether the connection is terminating.
		/// </summary>
		public bool IsTerminating {
			get {
				var state = State;
				return state == ConnectionState.Closing || state == ConnectionState.Failing;
			}
		}

		/// <summary>
		/// Gets a value indicating whether the connection is terminated.
		/// </summary>
		public bool IsTerminated {
			get {
				var state = State;
				return state == ConnectionState.Closed || state == ConnectionState.Failed;
			}
		}

		/// <summary>
		/// Gets a value indicating whether the connection is terminating or terminated.
		/// </summary>
		public bool IsTerminatingOrTerminated {
			get {
				return IsTerminating || IsTerminated;
			}
		}

		private void LogInvalidStateTransition(ConnectionState state) {
			if (Log.IsDebugEnabled) {
				Log.Debug(String.Format("Connection {0} state is currently {1}. Cannot transition to {2}.", Id, State.ToString().ToLower(), state.ToString().ToLower()));
			}
		}

		/// <summary>
		/// Gets the current state of the connection.
		/// </summary>
		public ConnectionState State {
			get {
				return _StateMachine.State;
			}
		}

		/// <summary>
		/// Sets the state of the connection.
		/// </summary>
		/// <returns></returns>
		internal bool SetState(ConnectionState state) {
			return SetState(state, null);
		}

		/// <summary>
		/// Sets the state of the connection.
		/// </summary>
		/// <returns></returns>
		internal virtual bool SetState(ConnectionState state, Error error) {
			// Returns true only when the state machine accepted the transition; a repeat of the
			// current state, or Closing requested after Closed or Failed, returns false without
			// logging.
			bool connecting = false;
			lock (ConnectionLock) {
				// Failing is the only state that carries an error, so these two checks reject a
				// missing error on Failing and any error on other states.
				if (state == ConnectionState.Failing && error == null) {
					throw new Exception("Transitioning to the failing state requires an error.");
				}
				if (state != ConnectionState.Failing && error != null) {
					throw new Exception("An error can only be specified when transitioning to the failing state.");
				}

				// Error is set before the handlers run so that OnStateChange and the dispatched
				// Failed rejection both see the new error.
				if (_StateMachine.Transition(state)) {

					//set the state and error
					if (error != null) {
						this.Error = error;
					}

					//construct the identifier
					var ident = Id;
					var extId = ExternalId;
					if (extId != null) {
						ident = String.Format("{0} (external ID {1})", Id, extId);
					}

					//set the connecting flag, needed to prevent deadlock
					connecting = State == ConnectionState.Connecting;

					//log the state change
					if (Log.IsInfoEnabled) {
						if (State == ConnectionState.Connecting) {
							Log.Info(String.Format("Connection {0} took {1}ms to initialize (offer/answer signalling).", Id, _StateMachine.LastStateMillis));
						}
						else if (State == ConnectionState.Connected) {
							Log.Info(String.Format("Connection {0} took {1}ms to connect (connectivity checks and secure key exchange).", Id, _StateMachine.LastStateMillis));
						}
						String errorStr = null;
						if (error != null) {
							errorStr = error.GetDescription();
						}
						if (errorStr == null) {
							Log.Info(String.Format("Setting connection {0} state to {1}.", ident, State.ToString().ToLower()));
						}
						else {
							Log.Info(String.Format("Setting connection {0} state to {1}. Error: {2}", ident, State.ToString().ToLower(), errorStr));
						}
					}

					//raise synchronous events
					RaiseStateChange();

					//process connection state change
					ProcessStateChange();
				}
				else {
					// A same-state or late Closing request is a normal no-op and is not logged as
					// an invalid transition.
					if (state == State) {
						return false;
					}
					else if (state == ConnectionState.Closing &&
						(State == ConnectionState.Closed || State == ConnectionState.Failed)) {
						return false;
					}

					//log the invalid state transition
					LogInvalidStateTransition(state);
					return false;
				}
			}
			// The flag is captured inside the lock and acted on here because RaiseCachedCandidates
			// must run with ConnectionLock released; calling it while holding the lock can
			// deadlock against locks taken by subclass code.
			if (connecting) {
				//raise cached candidates now that state is not connecting
				//must call this outside of the locked region, TrickleIceConnection.RaiseCachedCandidates()
				//can indirectly take a lock to the offer/answer test harness, it can lead to deadlock
				RaiseCachedCandidates();
			}
			return true;
		}

		/// <summary>
		/// Only Connected, Closed and Failed settle promises; the other states only notify
		/// OnStateChange.
		/// </summary>
		private void RaiseStateChange() {
			switch (State) {
				case ConnectionState.Connected:
					ManagedThread.Dispatch(() => {
						RaiseConnected();
					});
					break;
				case ConnectionState.Closed:
					ManagedThread.Dispatch(() => {
						RaiseTerminated(false);
					});
					break;
				case ConnectionState.Failed:
					ManagedThread.Dispatch(() => {
						RaiseTerminated(true);
					});
					break;
			}

			//raise the state change
			var onStateChange = OnStateChange;
			if(onStateChange != null) {
				try {
					onStateChange(Instance);
				}
				catch (Exception ex) {
					Log.Error(String.Format("Exception occurred while raising state change to the application code for connection {0}.", Id), ex);
				}
			}
		}

		private void RaiseConnected() {
			if (_Connected.State == FutureState.Pending) {
				_Connected.Resolve(null);
			}
		}

		/// <summary>
		/// Exactly one of the three terminal promises resolves and the others reject, and each is
		/// touched only while still pending, so a second call has no effect. On failure the
		/// rejections carry Error.Exception, which relies on Error having been set when Failing was
		/// entered.
		/// </summary>
		private void RaiseTerminated(bool failed) {

			//handle the case of failing
			if (failed) {

				//reject any pending connected and closed promises
				if (_Connected.State == FutureState.Pending) {
					_Connected.Reject(Error.Exception);
				}
				if (_Closed.State == FutureState.Pending) {
					_Closed.Reject(Error.Exception);
				}

				//resolve the failed future promise
				if (_Failed.State == FutureState.Pending) {
					_Failed.Resolve(null);
				}
				return;
			}

			//reject any pending connected and failed promises
			if (_Connected.State == FutureState.Pending) {
				_Connected.Reject(new Exception("Connection closed."));
			}
			if (_Failed.State == FutureState.Pending) {
				_Failed.Reject(new Exception("Connection closed."));
			}

			//resolve the closed future promise
			if (_Closed.State == FutureState.Pending) {
				_Closed.Resolve(null);
			}
		}

		/// <summary>
		/// Processes state changes.
		/// </summary>
		protected virtual void ProcessStateChange() {
			var streams = Streams;
			if (streams != null) {
				foreach (var stream in streams) {
					if (State == ConnectionState.Initializing) {
						stream.SetState(StreamState.Initializing);
					}
					else if (State == ConnectionState.Connecting) {
						stream.SetState(StreamState.Connecting);
					}
					else if (State == ConnectionState.Connected) {
						stream.SetState(StreamState.Connected);
					}
					else if (State == ConnectionState.Closing) {
						stream.SetState(StreamState.Closing);
					}
					else if (State == ConnectionState.Closed) {
						stream.SetState(StreamState.Closed);
					}
					else if (State == ConnectionState.Failing) {
						stream.SetState(StreamState.Failing);
					}
					else if (State == ConnectionState.Failed) {
						stream.SetState(StreamState.Failed);
					}
				}
			}
		}

		/// <summary>
		/// Takes and empties the cache of early remote candidates so that none is added twice,
		/// replays them in arrival order, and finally sends any local candidates held back until now.
		/// </summary>
		internal void RaiseCachedCandidates() {
			List<RemoteCandidatePromise> cachedPromises;
			lock (EarlyRemoteCandidatePromises) {
				cachedPromises = new List<RemoteCandidatePromise>(EarlyRemoteCandidatePromises);
				EarlyRemoteCandidatePromises.Clear();
			}
			foreach (var candidate in cachedPromises) {
				AddRemoteCandidatePromise(candidate);
			}
			DoSendCachedLocalCandidates();
		}

		/// <summary>
		/// Raised when the state of the connection changes.
		/// </summary>
		public event Action1<TConnection> OnStateChange;

		/// <summary>
		/// Raised when the ICE gather state transitions.
		/// </summary>
		public event Action1<TConnection> OnGatheringStateChange;

		/// <summary>
		/// Raised when the ICE connection state transitions.
		/// </summary>
		public event Action1<TConnection> OnIceConnectionStateChange;

		/// <summary>
		/// Raised when the local description is processed.
		/// </summary>
		public event Action2<TConnection,SessionDescription> OnLocalDescription;

		/// <summary>
		/// Raised when the remote description is processed.
		/// </summary>
		public event Action2<TConnection,SessionDescription> OnRemoteDescription;

		/// <summary>
		/// Raised when a local candidate is processed.
		/// </summary>
		public event Action2<TConnection,Candidate> OnLocalCandidate;

		/// <summary>
		/// Raised when a remote candidate is processed.
		/// </summary>
		public event Action2<TConnection,Candidate> OnRemoteCandidate;

		protected void RaiseGatheringStateChange(TConnection connection) {
			var onGatheringStateChange = OnGatheringStateChange;
			if (onGatheringStateChange != null) {
				try {
					onGatheringStateChange(connection);
				}
				catch (Exception ex) {
					Log.Error(String.Format("Exception occurred while raising gathering state change to the application code for connection {0}.", Id), ex);
				}
			}
		}

		protected void RaiseIceConnectionStateChange(TConnection connection) {
			var onIceConnectionStateChange = OnIceConnectionStateChange;
			if (onIceConnectionStateChange != null) {
				try {
					onIceConnectionStateChange(connection);
				}
				catch (Exception ex) {
					Log.Error(String.Format("Exception occurred while raising ICE connection state change to the application code for connection {0}.", Id), ex);
				}
			}
		}

		private void RaiseLocalDescription(SessionDescription localDescription) {
			var onLocalDescription = OnLocalDescription;
			if (onLocalDescription != null) {
				try {
					onLocalDescription(Instance, localDescription);
				}
				catch (Exception ex) {
					Log.Error(String.Format("Exception occurred while raising local description to the application code for connection {0}.", Id), ex);
				}
			}
		}

		private void RaiseRemoteDescription(SessionDescription remoteDescription) {
			var onRemoteDescription = OnRemoteDescription;
			if (onRemoteDescription != null) {
				try {
					onRemoteDescription(Instance, remoteDescription);
				}
				catch (Exception ex) {
					Log.Error(String.Format("Exception occurred while raising remote description to the application code for connection {0}.", Id), ex);
				}
			}
		}

		protected virtual void RaiseLocalCandidate(Candidate localCandidate) {

			//raise a local candidate		
			var onLocalCandidate = OnLocalCandidate;
			// A candidate already marked Dispatched is not raised again, but it is still logged
			// below.
			if (onLocalCandidate != null && !localCandidate.Dispatched) {
				try {
					onLocalCandidate(Instance, localCandidate);
				}
				catch (Exception ex) {
					Log.Error(String.Format("Exception occurred while raising local candidate to the application code for connection {0}.", Id), ex);
				}
			}

			if (localCandidate.RelayProtocol == ProtocolType.Tcp) {
				Log.Debug(String.Format("Local candidate for stream {0} (over TCP) for connection {2}:\n{1}", localCandidate.SdpMediaIndex, localCandidate.SdpCandidateAttribute, Id));
			}
			else if (localCandidate.RelayProtocol == ProtocolType.Tls) {
				Log.Debug(String.Format("Local candidate for stream {0} (over TLS) for connection {2}:\n{1}", localCandidate.SdpMediaIndex, localCandidate.SdpCandidateAttribute, Id));
			}
			else {
				Log.Debug(String.Format("Local candidate for stream {0} for connection {2}:\n{1}", localCandidate.SdpMediaIndex, localCandidate.SdpCandidateAttribute, Id));
			}
		}


		/// <summary>
		/// Gets a value indicating whether trickle ICE behavior should be a connection-wide setting
		/// instead of a stream setting.
		/// </summary>
		internal bool UseTrickleIce {
			get {
				return _UseTrickleIce;
			}
			set {
				_UseTrickleIce = value;
			}
		}

		/// <summary>
		/// Gets or sets the trickle ICE policy. Defaults to FullTrickle.
		/// </summary>
		public TrickleIcePolicy TrickleIcePolicy {
			get {
				return _TrickleIcePolicy;
			}
			// FullTrickle turns trickle on; HalfTrickle starts with it off until a remote
			// description shows peer support (see DoProcessDescription).
			set {
				_TrickleIcePolicy = value;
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
		/// Create an SDP offer.
		/// </summary>
		/// <returns></returns>
		public Future<SessionDescription> CreateOffer() {

			//create the promise
			var promise = new Promise<SessionDescription>();

			//create the offer
			CreateOfferWrapper(promise);

			//return the promise
			return promise;
		}

		protected abstract void DoSendCachedLocalCandidates();

		/// <summary>
		/// The wrapper turns both a synchronous throw from DoCreateOffer and a later rejection into
		/// an asynchronous rejection of the caller's promise, so CreateOffer never throws.
		/// </summary>
		private void CreateOfferWrapper(Promise<SessionDescription> asyncPromise) {
			try {

				//create a new promise
				var iPromise = new Promise<SessionDescription>();

				//do create offer
				DoCreateOffer(iPromise);

				//sync the next promise
				iPromise.Then((SessionDescription sd) => {

					//resolve the sync
					asyncPromise.ResolveAsync(sd);

				}, (Exception ex) => {

					//reject the sync
					asyncPromise.RejectAsync(ex);

				});

			}
			catch (Exception ex) {

				//reject the promise
				asyncPromise.RejectAsync(ex);
			}
		}

		/// <summary>
		/// Create an SDP answer.
		/// </summary>
		/// <returns></returns>
		public Future<SessionDescription> CreateAnswer() {

			//create the promise
			var promise = new Promise<SessionDescription>();

			//create the answer
			CreateAnswerWrapper(promise);

			//return the promise
			return promise;
		}

		/// <summary>
		/// Has the same contract as CreateOfferWrapper, but for answers.
		/// </summary>
		private void CreateAnswerWrapper(Promise<SessionDescription> asyncPromise) {
			try {

				//create a new promise
				var iPromise = new Promise<SessionDescription>();

				//do create answer
				DoCreateAnswer(iPromise);

				//sync the next promise
				iPromise.Then((SessionDescription sd) => {

					//resolve the sync
					asyncPromise.ResolveAsync(sd);

				}, (Exception ex) => {

					//reject the sync
					asyncPromise.RejectAsync(ex);

				});

			}
			catch (Exception ex) {

				//reject the promise
				asyncPromise.RejectAsync(ex);
			}
		}

		/// <summary>
		/// Add a remote candidate to the initialized connection.
		/// </summary>
		/// <param name="remoteCandidate"></param>
		/// <returns></returns>
		public Future<Candidate> AddRemoteCandidate(Candidate remoteCandidate) {

			//create the remote candidate promise
			var promise = new RemoteCandidatePromise(remoteCandidate);			
			// Candidates that arrive before the connection leaves New or Initializing are cached
			// and replayed by RaiseCachedCandidates once the state becomes Connecting.
			bool cached = false;
			lock (EarlyRemoteCandidatePromises) {
				if (State == ConnectionState.New || 
					State == ConnectionState.Initializing) {

					//connection has not been initialized, need to cache remote candidate
					EarlyRemoteCandidatePromises.Add(promise);
					cached = true;
				}
			}
			if (cached) {

				//if connection has been initialized, add remote candidate
				if (State != ConnectionState.New &&
					State != ConnectionState.Initializing) {

					//remove candidate from queue
					bool removed;
					lock (EarlyRemoteCandidatePromises) {
						removed = EarlyRemoteCandidatePromises.Remove(promise);
					}

					//add cached candidate
					if (removed) {
						AddRemoteCandidatePromise(promise);
					}
				}
			}
			else {
				// Candidates that arrive while terminating or terminated are neither cached nor
				// added, so the returned promise is never settled.
				if (!IsTerminatingOrTerminated) {
					AddRemoteCandidatePromise(promise);
				}
			}

			//return the promise
			return promise;
		}

		internal virtual void UpdateRemoteCandidateIndex(Candidate candidate) {
		}

		/// <summary>
		/// Any exception from indexing, the event or the subclass rejects this candidate's promise
		/// instead of propagating, so one bad cached candidate does not stop the replay of the
		/// rest.
		/// </summary>
		private void AddRemoteCandidatePromise(RemoteCandidatePromise remoteCandidatePromise) {
			try {

				//get the remote candidate
				var remoteCandidate = remoteCandidatePromise.RemoteCandidate;

				//update the remote candidate index
				UpdateRemoteCandidateIndex(remoteCandidate);

				//raise remote candidate
				RaiseRemoteCandidate(remoteCandidatePromise.RemoteCandidate);

				//do add remote candidate
				DoAddRemoteCandidate(remoteCandidatePromise, remoteCandidatePromise.RemoteCandidate);

			}
			catch (Exception ex) {

				//reject the promise
				remoteCandidatePromise.Reject(ex);
			}
		}

		protected abstract bool DoCreateOffer(Promise<SessionDescription> promise);

		protected abstract void DoCreateAnswer(Promise<SessionDescription> promise);

		protected abstract void DoAddRemoteCandidate(Promise<Candidate> promise, Candidate remoteCandidate);

		private void RaiseRemoteCandidate(Candidate remoteCandidate) {

			//raise remote candidate
			var onRemoteCandidate = OnRemoteCandidate;
			if (onRemoteCandidate != null) {
				try {
					onRemoteCandidate(Instance, remoteCandidate);
				} catch (Exception ex) {
					Log.Error(String.Format("Exception occurred while raising remote candidate to the application code for connection {0}.", Id), ex);
				}
			}
			Log.Debug(String.Format("Remote candidate for stream {0} for connection {2}:\n{1}", remoteCandidate.SdpMediaIndex, remoteCandidate.SdpCandidateAttribute, Id));
		}

		/// <summary>
		/// Gets the local description associated with the connection. May be null if no local
		/// description has been set. If set, new streams cannot be added.
		/// </summary>
		public abstract SessionDescription LocalDescription {
			get;
		}

		/// <summary>
		/// Set the local SDP description on the connection.
		/// </summary>
		/// <param name="localDescription"></param>
		/// <returns></returns>
		public Future<SessionDescription> SetLocalDescription(SessionDescription localDescription) {

			//create the promise
			var promise = new Promise<SessionDescription>();

			//sync the next promise
			try {
				SetLocalDescriptionInternal(promise, localDescription);
			}
			catch (Exception ex) {
				promise.Reject(ex);
			}

			//return the promise
			return promise;
		}

		/// <summary>
		/// The description manager is updated and OnLocalDescription is raised before the
		/// terminating check, so they still run for a connection that is closing.
		/// </summary>
		private void SetLocalDescriptionInternal(Promise<SessionDescription> promise, SessionDescription localDescription) {

			//set local description
			SessionDescriptionManager.UpdateLocalDescription(localDescription);

			//raise local description
			RaiseLocalDescription(localDescription);

			//sync the next promise
			Future<SessionDescription> iPromise = null;
			// The terminating check and the subclass call share the lock so that a close cannot
			// slip in between them; the continuation below runs outside the lock.
			lock(ConnectionLock) {
				if (IsTerminatingOrTerminated) {
					throw new Exception(String.Format("Cannot set local description: connection is {0}.", State.ToString()));
				}

				//set local description
				iPromise = DoSetLocalDescriptionInternal(localDescription); 
			}

			//process local description
			iPromise.Then((SessionDescription ld) => {

				//catch all errors
				try {
					//log the local description
					Log.Debug(String.Format("Local session description ({0}) for connection {2}:\n{1}", ld.Type.ToString().ToLower(), ld.SdpMessage.ToString().Replace("\r\n", "\n"), Id));

					// Any simulcast on the negotiated local description, whether a simulcast
					// attribute with either direction or an SSRC group tagged "SIM", sets Error
					// and rejects the promise.
					var sdpMessage = ld.SdpMessage;
					if (sdpMessage != null) {
						foreach (var mediaDescription in sdpMessage.MediaDescriptions) {

							var simulcastAttribute = mediaDescription.GetSimulcastAttribute();
							if (simulcastAttribute != null) {
								if (simulcastAttribute.SendDescription != null) {
									var ex = new Exception("Sending simulcast streams is not supported.");
									Error = new Error(ErrorCode.ConnectionSimulcastNotSupported, ex);
									throw ex;
								}
								if (simulcastAttribute.ReceiveDescription != null) {
									var ex = new Exception("Receiving simulcast streams is not supported.");
									Error = new Error(ErrorCode.ConnectionSimulcastNotSupported, ex);
									throw ex;
								}
							}

							var ssrcGroupSsrcs = mediaDescription.GetSsrcGroupSsrcs("SIM");
							if (ssrcGroupSsrcs != null) {
								var ex = new Exception("Sending simulcast streams is not supported.");
								Error = new Error(ErrorCode.ConnectionSimulcastNotSupported, ex);
								throw ex;
							}

						}
					}

					//resolve the sync
					promise.Resolve(ld);
				}
				catch (Exception ex) {

					//reject the sync
					promise.Reject(ex);
				}
			}, (ex) => {

				//reject the sync
				promise.Reject(ex);
			});
		}

		private Future<SessionDescription> DoSetLocalDescriptionInternal(SessionDescription localDescription) {

			//create the promise
			var promise = new Promise<SessionDescription>();

			//set the local description
			DoSetLocalDescription(promise, localDescription);

			//return the promise
			return promise;
		}



		protected abstract void DoSetLocalDescription(Promise<SessionDescription> promise, SessionDescription localDescription);

		/// <summary>
		/// Gets the remote description associated with the connection. May be null if no local
		/// description has been set.
		/// </summary>
		public abstract SessionDescription RemoteDescription {
			get;
		}

		/// <summary>
		/// Sets the remote SDP description on the connection.
		/// </summary>
		/// <param name="remoteDescription"></param>
		/// <returns></returns>
		public Future<SessionDescription> SetRemoteDescription(SessionDescription remoteDescription) {

			//create the promise
			var promise = new Promise<SessionDescription>();

			//sync the next promise
			try {
				SetRemoteDescriptionInternal(promise, remoteDescription);
			}
			catch (Exception ex) {
				promise.Reject(ex);
			}

			//return the promise
			return promise;
		}

		private void SetRemoteDescriptionInternal(Promise<SessionDescription> promise, SessionDescription remoteDescription) {

			// Simulcast in the remote description is rejected before the application is notified
			// or any state is touched; the exception propagates to SetRemoteDescription, which
			// rejects the promise.
			var sdpMessage = remoteDescription.SdpMessage;
			if (sdpMessage != null) {
				foreach (var mediaDescription in sdpMessage.MediaDescriptions) {

					var simulcastAttribute = mediaDescription.GetSimulcastAttribute();
					if (simulcastAttribute != null) {
						if (simulcastAttribute.ReceiveDescription != null) {
							var ex = new Exception("Sending simulcast streams is not supported.");
							Error = new Error(ErrorCode.ConnectionSimulcastNotSupported, ex);
							throw ex;
						}
						if (simulcastAttribute.SendDescription != null) {
							var ex = new Exception("Receiving simulcast streams is not supported.");
							Error = new Error(ErrorCode.ConnectionSimulcastNotSupported, ex);
							throw ex;
						}
					}

					var ssrcGroupSsrcs = mediaDescription.GetSsrcGroupSsrcs("SIM");
					if (ssrcGroupSsrcs != null) {
						var ex = new Exception("Receiving simulcast streams is not supported.");
						Error = new Error(ErrorCode.ConnectionSimulcastNotSupported, ex);
						throw ex;
					}

				}
			}

			//raise remote description
			RaiseRemoteDescription(remoteDescription);

			//sync the next promise
			Future<SessionDescription> iPromise = null;
			lock(ConnectionLock) {
				// A later remote description must keep the same session id and carry a strictly
				// larger version; for example, with a current version of 2, version 2 is rejected
				// and version 3 is accepted.
				VerifySessionIdAndVersion(remoteDescription);

				if (IsTerminatingOrTerminated) {
					throw new Exception(String.Format("Cannot set remote description: connection is {0}.", State.ToString()));
				}

				//set remote description
				iPromise = DoSetRemoteDescriptionInternal(remoteDescription); 
			}

			//process remote description
			iPromise.Then((SessionDescription rd) => {

				//log the remote description
				Log.Debug(String.Format("Remote session description ({0}) for connection {2}:\n{1}", rd.Type.ToString().ToLower(), rd.SdpMessage.ToString().Replace("\r\n", "\n"), Id));

				//resolve the sync
				promise.Resolve(rd);
				
		}, (ex) => {

			//reject the sync
			promise.Reject(ex);
		});
		}

		/// <summary>
		/// The first remote description is accepted with any id and version, because there is
		/// nothing to compare it with yet.
		/// </summary>
		private void VerifySessionIdAndVersion(SessionDescription remoteDescription) {

			if (RemoteDescription != null) {

				var remoteSessionId = RemoteDescription.SessionId;
				var newSessionId = remoteDescription.SessionId;

				var remoteSessionVersion = RemoteDescription.SessionVersion;
				var newSessionVersion = remoteDescription.SessionVersion;

				if (remoteSessionId != newSessionId) {
					throw new Exception(String.Format("Received new remote description with session id {0} and session version {1}, but current remote description has id {2} and version {3}. Cannot set remote description.", newSessionId, newSessionVersion, remoteSessionId, remoteSessionVersion));
				}
				else if (remoteSessionVersion >= newSessionVersion) {
					throw new Exception(String.Format("Received new remote description with session id {0} and session version {1}, but current remote description has id {2} and version {3}. Cannot set remote description.", newSessionId, newSessionVersion, remoteSessionId, remoteSessionVersion));
				}
			}
		}

		private Future<SessionDescription> DoSetRemoteDescriptionInternal(SessionDescription remoteDescription) {

			//create the promise
			var promise = new Promise<SessionDescription>();

			//set the remote description
			DoSetRemoteDescription(promise, remoteDescription);

			//return the promise
			return promise;
		}

		protected abstract void DoSetRemoteDescription(Promise<SessionDescription> promise, SessionDescription remoteDescription);

		///<summary>
		/// Gets all of the streams on the connection.
		/// </summary>
		public abstract TStream[] Streams { get; }

		protected internal void RegisterStreamWithSessionDescriptionManager(TStream stream) {
			SessionDescriptionManager.AddStream(stream);
		}

		protected internal void UnregisterStreamWithSessionDescriptionManager(TStream stream) {
			SessionDescriptionManager.RemoveStream(stream);
		}

		/// <summary>
		/// Gets only the first stream on the connection.
		/// </summary>
		public TStream Stream {
			get {
				var streams = Streams;
				// Returns default(TStream), which is null for reference types, when there are no
				// streams; HasAudio, HasVideo and HasData rely on the same null result.
				if (streams == null || streams.Length == 0) {
					return default(TStream);
				}
				return streams[0];
			}
		}

		/// <summary>
		/// Gets a value indicating whether the connection has an audio stream.
		/// </summary>
		public bool HasAudio {
			get {
				return AudioStream != null;
			}
		}

		/// <summary>
		/// Gets a value indicating whether the connection has a video stream.
		/// </summary>
		public bool HasVideo {
			get {
				return VideoStream != null;
			}
		}

		/// <summary>
		/// Gets a value indicating whether the connection has a data stream.
		/// </summary>
		public bool HasData {
			get {
				return DataStream != null;
			}
		}

		/// <summary>
		/// Gets any audio streams on the connection.
		/// </summary>
		public abstract TAudioStream[] AudioStreams { get; }

		/// <summary>
		/// Gets any video streams on the connection.
		/// </summary>
		public abstract TVideoStream[] VideoStreams { get; }

		/// <summary>
		/// Gets any data streams on the connection.
		/// </summary>
		public abstract TDataStream[] DataStreams { get; }

		/// <summary>
		/// Gets only the audio stream on the connection.
		/// </summary>
		public TAudioStream AudioStream {
			get {
				var audioStreams = AudioStreams;
				if (audioStreams == null || audioStreams.Length == 0) {
					return default(TAudioStream);
				}
				return audioStreams[0];
			}
		}

		/// <summary>
		/// Gets only the video stream on the connection.
		/// </summary>
		public TVideoStream VideoStream {
			get {
				var videoStreams = VideoStreams;
				if (videoStreams == null || videoStreams.Length == 0) {
					return default(TVideoStream);
				}
				return videoStreams[0];
			}
		}

		/// <summary>
		/// Gets only the data stream on the connection.
		/// </summary>
		public TDataStream DataStream {
			get {
				var dataStreams = DataStreams;
				if (dataStreams == null || dataStreams.Length == 0) {
					return default(TDataStream);
				}
				return dataStreams[0];
			}
		}

		/// <summary>
		/// Gets the session description manager, used to manage session description operations for the connection.
		/// </summary>
		internal abstract SessionDescriptionManagerBase <TStream,TAudioStream,TVideoStream,TDataStream,TDataChannel> SessionDescriptionManager {
			get;
			set;
		}

		/// <summary>
		/// The ICE connection state.
		/// </summary>
		public abstract IceConnectionState IceConnectionState {
			get;
			protected set;
		}

		/// <summary>
		/// The ICE gathering state.
		/// </summary>
		public abstract IceGatheringState GatheringState {
			get;
			protected set;
		}

		/// <summary>
		/// The stream's current signalling state.
		/// </summary>
		public SignallingState SignallingState {
			get {
				return _SignallingState;
			}
			// The handler runs under ConnectionLock and only when the value actually changes.
			protected set {
				lock (ConnectionLock) {
					if (_SignallingState != value) {
						_SignallingState = value;

						//raise signalling state change event
						var onSignallingStateChange = OnSignallingStateChange;
						if (onSignallingStateChange != null) {
							try {
								onSignallingStateChange(Instance);
							}
							catch (Exception ex) {
								Log.Error(String.Format("Exception occurred while raising signalling state change to the application code for connection {0}.", Id), ex);
							}
						}
					}
				}
			}
		}

		/// <summary>
		/// Raised when the connection's signalling state changes.
		/// </summary>
		public event Action1<TConnection> OnSignallingStateChange;

		/// <summary>
		/// Gets the connection statistics. This operation sends requests to peers (e.g. RTCP reports) and executes
		/// blocking network calls. Do not call at a high frequency.
		/// </summary>
		/// <returns></returns>
		public abstract Future<ConnectionStats> GetStats();

		protected Error ProcessDescription(SessionDescription description, bool isLocalDescription) {
			lock (ConnectionLock) {
				return DoProcessDescription(description, isLocalDescription);
			}
		}

		/// <summary>
		/// Under HalfTrickle, trickle ICE is decided by whether the remote description advertises
		/// support, and each remote description processed re-decides it; local descriptions leave
		/// it unchanged.
		/// </summary>
		protected virtual Error DoProcessDescription(SessionDescription description, bool isLocalDescription) {
			var error = SessionDescriptionManager.ProcessDescription(description, isLocalDescription);
			if(error != null) {
				return error;
			}
			if (!isLocalDescription && TrickleIcePolicy == TrickleIcePolicy.HalfTrickle) {
				if (description.SdpMessage.SupportsTrickleIce) {
					Log.Debug(String.Format("Peer supports Trickle-Ice. Trickle Ice will be enabled in all subsequent communications with the peer for the lifetime of connection {0}.", Id));
					UseTrickleIce = true;
				}
				else {
					UseTrickleIce = false;
				}
			}
			return null;
		}
	}
}
