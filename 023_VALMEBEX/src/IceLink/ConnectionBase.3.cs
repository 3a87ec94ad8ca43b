using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// Provides a base for connections.
	/// </summary>
	/// <typeparam name="TConnection">Type</typeparam>
	/// <threadsafety static="true" instance="true" />
	/// <module>Core</module>
[ComVisible(true)]
public abstract class ConnectionBase<TConnection> : Dynamic
{
	/// <summary>
	/// Performs an action after candidates are sent.
	/// </summary>
	/// <module>Connection</module>
	protected abstract void DoSendCachedLocalCandidates();

	/// <summary>
	/// The object representing the instance of the Connection.
	/// </summary>
	/// <module>Connection</module>
	protected abstract TConnection Instance { get; }

	/// <summary>
	/// Array of Streams for this Connection.
	/// </summary>
	/// <module>Connection</module>
	public abstract Stream[] Streams { get; }

	/// <summary>
	/// Adds the given Stream to this Connection. This method
	/// should only be called when the Connection State is New.
	/// </summary>
	/// <param name="stream">Stream to be added.</param>
	/// <returns>The Connection instance.</returns>
	/// <module>Connection</module>
	/// <example source="Connections/Trickle ICE/Async/Portable/Defines.cs" region="ICount" lang="CS" title="Connection" />
	/// <example source="Connections/Half Trickle ICE/Async/Portable/TrickleIce.cs" region="ICount" lang="CS" title="MediaOfferer" />
	/// <example source="Connections/Half Trickle ICE/Async/Portable/TrickleIce.cs" region="WebSocketMessages" lang="CS" title="Connections" />
	/// <example source="Connections/Full Trickle ICE/Async/Portable/TrickleIce.cs" region="PeerConnection" lang="CS" title="PeerConnection" />
	/// <example source="Connections/No Trickle ICE/Async/Portable/Defines.cs" region="ICount" lang="CS" title="Connection" />
	/// <example source="Connections/No Trickle ICE/Async/Portable/NoTrickleIce.cs" region="PeerConnection" lang="CS" title="PeerConnection" />
	/// <example source="Connections/No Trickle ICE/Async/Portable/NoTrickleIce.cs" region="WebSocketMessages" lang="CS" title="Connections" />
	/// <example source="Connection Negotiation/Trickle ICE/Defines.cs" region="Negotiation3" lang="CS" title="PeerConnection" />
	/// <example source="Connection Negotiation/Trickle ICE/Defines.cs" region="Negotiation4" lang="CS" title="PeerConnection" />
	/// <example source="Connection Negotiation/No Trickle ICE/Defines.cs" region="Negotiation3" lang="CS" title="PeerConnection" />
	/// <example source="Connection Negotiation/No Trickle ICE/Defines.cs" region="Negotiation4" lang="CS" title="PeerConnection" />
	public abstract TConnection AddStream(Stream stream);

	/// <summary>
	/// Removes the given Stream from this Connection. This
	/// method should only be called when the Connection State
	/// is New.
	/// </summary>
	/// <param name="stream">Stream to be removed.</param>
	/// <returns>The Connection instance.</returns>
	/// <module>Connection</module>
	public abstract TConnection RemoveStream(Stream stream);

	/// <summary>
	/// Adds the given Streams to this Connection. This method
	/// should only be called when the Connection State is
	/// New.
	/// </summary>
	/// <param name="streams">Array of Streams to be added.</param>
	/// <returns>The Connection instance.</returns>
	/// <module>Connection</module>
	public abstract TConnection AddStreams(Stream[] streams);

	/// <summary>
	/// Removes the given Streams from this Connection. This
	/// method should only be called when the Connection State
	/// is New.
	/// </summary>
	/// <param name="streams">Array of Streams to be removed.</param>
	/// <returns>The Connection instance.</returns>
	/// <module>Connection</module>
	public abstract TConnection RemoveStreams(Stream[] streams);

	/// <summary>
	/// Performs an action creating the Offer.
	/// </summary>
	/// <param name="promise">Promise to resolve with SessionDescription returned.</param>
	/// <module>Connection</module>
	protected abstract bool DoCreateOffer(Promise<SessionDescription> promise);

	/// <summary>
	/// Performs an action creating the Answer.
	/// </summary>
	/// <param name="promise">Promise to resolve with SessionDescription returned.</param>
	/// <module>Connection</module>
	protected abstract void DoCreateAnswer(Promise<SessionDescription> promise);

	/// <summary>
	/// Performs the action of Adding a RemoteCandidate.
	/// </summary>
	/// <param name="promise">Promise to resolve with Candidate</param>
	/// <param name="remoteCandidate">Candidate that is to be added remotely.</param>
	/// <module>Connection</module>
	protected abstract void DoAddRemoteCandidate(Promise<Candidate> promise, Candidate remoteCandidate);
	
	/// <summary>
	/// Gets Local SessionDescription.
	/// </summary>
	/// <module>Connection</module>
	/// <seealso cref="SetLocalDescription" />
	/// <example source="Connections/Trickle ICE/Async/Portable/TrickleIce.cs" region="MediaAnswerer" lang="CS" title="MediaAnswerer" />
	/// <example source="Connections/Trickle ICE/Async/Portable/TrickleIce.cs" region="MediaOfferer" lang="CS" title="MediaOfferer" />
	/// <example source="Connections/Half Trickle ICE/Async/Portable/TrickleIce.cs" region="ReceivedMessage" lang="CS" title="MediaOfferer" />
	/// <example source="Connections/Half Trickle ICE/Async/Portable/TrickleIce.cs" region="WebSocketMessages" lang="CS" title="Connections" />
	/// <example source="Connections/Full Trickle ICE/Async/Portable/TrickleIce.cs" region="PeerConnection" lang="CS" title="PeerConnection" />
	/// <example source="Connections/No Trickle ICE/Async/Portable/NoTrickleIce.cs" region="PeerConnection" lang="CS" title="PeerConnection" />
	/// <example source="Connections/No Trickle ICE/Async/Portable/NoTrickleIce.cs" region="WebSocketMessages" lang="CS" title="Connections" />
	/// <example source="Connection Negotiation/Trickle ICE/Defines.cs" region="Negotiation3" lang="CS" title="PeerConnection" />
	/// <example source="Connection Negotiation/Trickle ICE/Defines.cs" region="Negotiation4" lang="CS" title="PeerConnection" />
	/// <example source="Connection Negotiation/No Trickle ICE/Defines.cs" region="Negotiation3" lang="CS" title="PeerConnection" />
	/// <example source="Connection Negotiation/No Trickle ICE/Defines.cs" region="Negotiation4" lang="CS" title="PeerConnection" />
	public abstract SessionDescription LocalDescription { get; }

	/// <summary>
	/// Performs action of Setting the Local SessionDescription.
	/// </summary>
	/// <param name="promise">Promise to resolve to SessionDescription.</param>
	/// <param name="localDescription">SessionDescription that will become local of a Connection.</param>
	/// <module>Connection</module>
	/// <see cref="LocalDescription" />
	protected abstract void DoSetLocalDescription(Promise<SessionDescription> promise, SessionDescription localDescription);
	
	/// <summary>
	/// Gets Remote SessionDescription.
	/// </summary>
	/// <module>Connection</module>
	/// <seealso cref="SetRemoteDescription" />
	public abstract SessionDescription RemoteDescription { get; }

	/// <summary>
	/// Performs action of Setting the Remote SessionDescription.
	/// </summary>
	/// <param name="promise">Promise to Resolve to SessionDescription.</param>
	/// <param name="remoteDescription">SessionDescription that will become remote of a Connection.</param>
	/// <module>Connection</module>
	/// <seealso cref="RemoteDescription" />
	protected abstract void DoSetRemoteDescription(Promise<SessionDescription> promise, SessionDescription remoteDescription);

	/// <summary>
	/// Processes Sdp MediaDescription.
	/// </summary>
	/// <param name="stream">Stream used to parse the MediaDescription.</param>
	/// <param name="sdpMediaDescription">MediaDescription that will get parsed.</param>
	/// <param name="sdpMediaIndex">Index of MediaDescription being processed.</param>
	/// <param name="isLocalDescription">Determines if the given SessionDescription is the local or remote SessionDescription.</param>
	/// <param name="isRenegotiation">Determines if the given session description is a renegotiation.</param>
	/// <module>Connection</module>
	protected abstract Error ProcessSdpMediaDescription(Stream stream, VALMEBEX.IceLink.Sdp.MediaDescription sdpMediaDescription, int sdpMediaIndex, bool isLocalDescription, bool isRenegotiation);

	/// <summary>
	/// Closes the Connection.
	/// </summary>
	public abstract void Close();

	/// <summary>
	/// Initializes an instance of the <see cref="ConnectionBase" /> class.
	/// </summary>
	/// <module>Connection</module>
	public ConnectionBase()
	{
		// Three separate GUIDs with the dashes stripped, so each is 32 hex characters. Id,
		// InternalId and TieBreaker are independent of each other, and only Id can be reassigned
		// later.
		Id = Guid.NewGuid().ToString().Replace("-", "");
		InternalId = Guid.NewGuid().ToString().Replace("-", "");
		TieBreaker = Guid.NewGuid().ToString().Replace("-", "");
		State = ConnectionState.New;
		// Timeout defaults to 30000 and DeadStreamTimeout to 15000. Per the DeadStreamTimeout
		// remarks, the dead-stream value is in milliseconds.
		Timeout = 30000;
		DeadStreamTimeout = 15000;
		IceGatherPolicy = IceGatherPolicy.All;
		TrickleIceSupport = TrickleIceSupportPolicy.FullTrickle;
	}

	/// <summary>
	/// Gets or sets the error of the Connection.
	/// </summary>
	/// <module>Connection</module>
	public Error Error { get; protected set; }

	private ConnectionState _State;
	/// <summary>
	/// Gets or sets the current state of the Connection.
	/// </summary>
	/// <module>Connection</module>
	/// <events>
	/// <event name="OnStateChange" cref="ConnectionBase" />
	/// </events>
	public ConnectionState State
	{
		get { return _State; }
		protected set
		{
			// Every state change, including the extra intermediate one, is raised while
			// ConnectionLock is held. OnStateChange handlers therefore run under the lock.
			lock (ConnectionLock)
			{
				// conditionally raise state change event
				if (_State != value)
				{
					// when transitioning to Closed state via a method other than Close, transition to
					// Closing state first
					if (value == ConnectionState.Closed)
					{
						// A direct move to Closed from any state except Closing is split into two
						// steps. Closing is raised first, then Closed, so listeners always see
						// Closing before Closed.
						if (_State != ConnectionState.Closing)
						{
							Log.Debug("Connection is about to transition to the Closed state, but it is not in the Closing state. Raising Closing state first.");

							_State = ConnectionState.Closing;
							RaiseStateChange();
						}
					}
					// when transitioning to Failed state via a method other than Close, transition to
					// Failing state first
					else if (value == ConnectionState.Failed)
					{
						// A direct move to Failed first raises Failing, unless the connection is
						// already Closing or Failing. From Closing, Failed follows with no Failing
						// step.
						if ((_State != ConnectionState.Closing) && (_State != ConnectionState.Failing))
						{
							Log.Debug("Connection is about to transition to the Failed state, but it is not in the Failing or Closing state. Raising Failing state first.");

							// This ensures a failed connection always carries an Error. Any error
							// already set by the caller is kept and not overwritten.
							if (Error == null)
                            {
								Error = new Error(ErrorCode.ConnectionInternalError);
                            }
							_State = ConnectionState.Failing;
							RaiseStateChange();
						}						
					}

					Log.Debug(string.Format("Setting Connection state to {1} for Connection {0}.", Id, value.ToString()));

					// If an intermediate state was raised above, this raises a second
					// OnStateChange for the final value. ProcessStateChange runs only once, and
					// only for the final value.
					_State = value;
					RaiseStateChange();
					ProcessStateChange();					
				}
			}
		}
	}

	/// <summary>
	/// Processes a change of the Connection state.
	/// </summary>
	/// <module>Connection</module>
	internal virtual void ProcessStateChange()
	{
		// On entering Connecting, remote candidates that arrived while the state was New or
		// Initializing are processed in arrival order. After that, locally cached candidates are
		// sent.
		if (State == ConnectionState.Connecting)
		{
			foreach (var remoteCandidatePromise in EarlyRemoteCandidatePromises)
			{
				AddRemoteCandidatePromise(remoteCandidatePromise);
			}
			// The list is cleared after the replay, so a candidate queued early is never added
			// twice.
			EarlyRemoteCandidatePromises.Clear();
			DoSendCachedLocalCandidates();
		}
	}

	/// <summary>
	/// Gets or sets the Id of the Connection.
	/// </summary>
	/// <module>Connection</module>
	public string Id { get; set; }

	/// <summary>
	/// Gets or sets the private Id of the Connection.
	/// </summary>
	/// <module>Connection</module>
	internal string InternalId { get; private set; }

	/// <summary>
	/// Gets or sets the TieBreaker of the Connection.
	/// </summary>
	/// <module>Connection</module>
	public string TieBreaker { get; private set; }

	/// <summary>
	/// Raises the local description event.
	/// </summary>
	/// <param name="localDescription">Local session description.</param>
	/// <module>Connection</module>
	private void RaiseLocalDescription(SessionDescription localDescription)
	{
		var localDescriptionHandler = OnLocalDescription;
		if (localDescriptionHandler != null) localDescriptionHandler(Instance, localDescription);
	}

	/// <summary>
	/// Raises the remote description event.
	/// </summary>
	/// <param name="remoteDescription">Remote session description.</param>
	/// <module>Connection</module>
	private void RaiseRemoteDescription(SessionDescription remoteDescription)
	{
		var remoteDescriptionHandler = OnRemoteDescription;
		if (remoteDescriptionHandler != null) remoteDescriptionHandler(Instance, remoteDescription);
	}

	/// <summary>
	/// Raises the local candidate event.
	/// </summary>
	/// <param name="localCandidate">Local candidate.</param>
	/// <threadsafety static="false" />
	/// <module>Connection</module>
	protected void RaiseLocalCandidate(Candidate localCandidate)
	{
		var localCandidateHandler = OnLocalCandidate;
		// A candidate already marked Dispatched is not raised to handlers again. It is still
		// logged.
		if ((localCandidateHandler != null) && !localCandidate.Dispatched) localCandidateHandler(Instance, localCandidate);

		Log.Debug(string.Format("Local candidate for stream {0}:\r\n{1}", localCandidate.SdpMediaIndex.ToString(), localCandidate.SdpCandidateAttribute.ToString()));
	}

	/// <summary>
	/// Raises the remote candidate event.
	/// </summary>
	/// <param name="remoteCandidate">Remote candidate.</param>
	/// <module>Connection</module>
	private void RaiseRemoteCandidate(Candidate remoteCandidate)
	{
		var remoteCandidateHandler = OnRemoteCandidate;
		if (remoteCandidateHandler != null) remoteCandidateHandler(Instance, remoteCandidate);

		Log.Debug(string.Format("Remote candidate for stream {0}:\r\n{1}", remoteCandidate.SdpMediaIndex.ToString(), remoteCandidate.SdpCandidateAttribute.ToString()));
	}

	/// <summary>
	/// Raised when the Local Description is ready.
	/// </summary>
	/// <module>Connection</module>
	/// <events>
	/// <event name="OnLocalDescription" cref="ConnectionBase" />
	/// </events>
	public event Action2<TConnection, SessionDescription> OnLocalDescription;

	/// <summary>
	/// Raised when the Remote Description is ready.
	/// </summary>
	/// <module>Connection</module>
	/// <events>
	/// <event name="OnRemoteDescription" cref="ConnectionBase" />
	/// </events>
	public event Action2<TConnection, SessionDescription> OnRemoteDescription;

	/// <summary>
	/// Raised when the Local Candidate is ready.
	/// </summary>
	/// <module>Connection</module>
	/// <events>
	/// <event name="OnLocalCandidate" cref="ConnectionBase" />
	/// </events>
	public event Action2<TConnection, Candidate> OnLocalCandidate;

	/// <summary>
	/// Raised when the Remote Candidate is ready.
	/// </summary>
	/// <module>Connection</module>
	/// <events>
	/// <event name="OnRemoteCandidate" cref="ConnectionBase" />
	/// </events>
	public event Action2<TConnection, Candidate> OnRemoteCandidate;

	/// <summary>
	/// Raised when the State changes.
	/// </summary>
	/// <module>Connection</module>
	/// <events>
	/// <event name="OnStateChange" cref="ConnectionBase" />
	/// </events>
	public event Action1<TConnection> OnStateChange;

	/// <summary>
	/// Raises the state change event.
	/// </summary>
	/// <module>Connection</module>
	private void RaiseStateChange()
	{
		var stateChangeHandler = OnStateChange;
		if (stateChangeHandler != null) stateChangeHandler(Instance);
	}
	
	/// <summary>
	/// Lock object associated with this connection.
	/// </summary>
	/// <module>Connection</module>
	protected Object ConnectionLock = new Object();

	private TrickleIceSupportPolicy _TrickleIceSupport;
	/// <summary>
	/// Gets or sets the Trickle Ice Support Policy of the Connection.
	/// </summary>
	/// <module>Connection</module>
	public TrickleIceSupportPolicy TrickleIceSupport
	{
		get { return _TrickleIceSupport; }
		set { _TrickleIceSupport = value; }
	}
	
	/// <summary>
	/// Gets or sets the Timeout of the Connection.
	/// </summary>
	/// <module>Connection</module>
	public int Timeout { get; set; }

	/// <summary>
	/// Gets or sets the DeadStreamTimeout of the Connection.
	/// </summary>
	/// <remarks>
	/// This timeout, in milliseconds, determines how long an RTP stream can go without media traffic
	/// before the Connection determines that it has failed. Internally, the Connection destroys and
	/// recreates its underlying stream infrastructure when this timeout expires. The time between the
	/// reset and the resumption of traffic is known as a provisional state. The provisional state
	/// normally completes in under a second, but occasionally the state may last longer, causing a
	/// few seconds of lost media. Incrementing this timeout allows more time for the stream to resume
	/// and will potentially avert a reset, but the tradeoff is that it will also increase the amount
	/// of perceived-but-unneeded freeze that users will experience when a stream does not resume.
	/// Note that this setting does not affect RTCP, which has its own internal timeout equal to 5%
	/// of its raw RTCP report rate.
	/// </remarks>
	/// <module>Connection</module>
	/// <example source="Chats/Media Collaboration/Multiple Relays/Wpf/Media2MediaConnection.xaml.cs" region="Import" lang="CS" title="Winforms | Wpf" />
	/// <example source="Chats/Media Collaboration/Multiple Relays/Wpf/Media2MediaConnection.xaml.cs" region="Connection" lang="CS" title="Winforms | Wpf" />
	/// <example source="Chats/Media Collaboration/Multiple Relays/WindowsPhone/Media2MediaConnectionPage.xaml.cs" region="Import" lang="CS" title="Winforms | Wpf" />
	/// <example source="Chats/Media Collaboration/Multiple Relays/WindowsPhone/Media2MediaConnectionPage.xaml.cs" region="Connection" lang="CS" title="Winforms | Wpf" />
	/// <example source="Chats/Media Collaboration/Multiple Relays/Xaml/Shared/Media2MediaConnection.xaml.cs" region="Import" lang="CS" title="Winforms | Wpf" />
	/// <example source="Chats/Media Collaboration/Multiple Relays/Xaml/Shared/Media2MediaConnection.xaml.cs" region="Connection" lang="CS" title="Winforms | Wpf" />
	/// <example source="Chats/VP8 Multicast/Multiple Relays/Desktop/Desktop.cs" region="DeadStreamTimeout" lang="CS" title="Wpf | WindowsPhone" />
	public int DeadStreamTimeout { get; set; }

	/// <summary>
	/// Gets or sets the IceGatherPolicy of the Connection.
	/// </summary>
	/// <module>Connection</module>
	/// <example source="NAT Traversal/Utils/DisableIceRelay.cs" region="SetIceGatherPolicy" lang="CS" title="NAT Traversal" />
	public IceGatherPolicy IceGatherPolicy { get; set; }

	private IceServerCollection _IceServers = new IceServerCollection();
	/// <summary>
	/// Gets or sets the array of IceServers.
	/// </summary>
	/// <module>Connection</module>
	/// <example source="Connections/Trickle ICE/Async/Portable/Defines.cs" region="Config" lang="CS" title="Connection" />
	/// <example source="Connections/No Trickle ICE/Async/Portable/Defines.cs" region="Config" lang="CS" title="Connection" />
	/// <example source="Connection Negotiation/Trickle ICE/Defines.cs" region="Negotiation3" lang="CS" title="PeerConnection" />
	/// <example source="Connection Negotiation/Trickle ICE/Defines.cs" region="Negotiation4" lang="CS" title="PeerConnection" />
	/// <example source="Connection Negotiation/Trickle ICE/Defines.cs" region="LoadBalancing3" lang="CS" title="PeerConnection" />
	/// <example source="Connection Negotiation/No Trickle ICE/Defines.cs" region="Negotiation3" lang="CS" title="PeerConnection" />
	/// <example source="Connection Negotiation/No Trickle ICE/Defines.cs" region="Negotiation4" lang="CS" title="PeerConnection" />
	/// <example source="Connection Negotiation/No Trickle ICE/Defines.cs" region="LoadBalancing3" lang="CS" title="PeerConnection" />
	public IceServer[] IceServers
	{
		get { return _IceServers.Values; }
		set { _IceServers.Replace(value); }
	}

	/// <summary>
	/// Get or sets the IceServer.
	/// </summary>
	/// <module>Connection</module>
	/// <example source="Connections/Trickle ICE/Async/Wpf/MainWindow.xaml.cs" region="IceAgent" lang="CS" title="Connection" />
	/// <example source="NAT Traversal/Utils/WebRtc.cs" region="IceAgent" lang="CS" title="NAT Traversal" />
	public IceServer IceServer
	{
		get { return _IceServers.Value; }
		set { _IceServers.Value = value; }
	}

	/// <summary>
	/// Adds an IceServer.
	/// </summary>
	/// <param name="iceServer">IceServer to add.</param>
	/// <exception cref="VALMEBEX.Exception">
	/// Thrown if the IceServer is not backed by valid data.
	/// </exception>
	/// <module>Connection</module>
	public void AddIceServer(IceServer iceServer)
	{
	    _IceServers.Add(iceServer);
	}

	/// <summary>
	/// Removes an IceServer.
	/// </summary>
	/// <param name="iceServer">IceServer to remove.</param>
	/// <module>Connection</module>
	public void RemoveIceServer(IceServer iceServer)
	{
	    _IceServers.Remove(iceServer);
	}

	/// <summary>
	/// Adds IceServers.
	/// </summary>
	/// <param name="iceServers">IceServers to add.</param>
	/// <exception cref="VALMEBEX.Exception">
	/// Thrown if any of the IceServers are not backed by valid data.
	/// </exception>
	/// <module>Connection</module>
	public void AddServers(IceServer[] iceServers)
	{
	    _IceServers.AddMany(iceServers);
	}

	/// <summary>
	/// Removes IceServers.
	/// </summary>
	/// <param name="iceServers">IceServers to remove.</param>
	/// <module>Connection</module>
	public void RemoveServers(IceServer[] iceServers)
	{
	    _IceServers.RemoveMany(iceServers);
	}

	/// <summary>
	/// Creates the Offer of a Connection.
	/// </summary>
	/// <module>Connection</module>
	/// <returns>The created offer.</returns>
	public Future<SessionDescription> CreateOffer()
	{
		var future = new Promise<SessionDescription>();
		try { DoCreateOffer(future); }
		catch (Exception ex) { future.Reject(ex); }
		return future;
	}

	/// <summary>
	/// Creates the Answer of a Connection.
	/// </summary>
	/// <module>Connection</module>
	/// <returns>The created answer.</returns>
	public Future<SessionDescription> CreateAnswer()
	{
		var future = new Promise<SessionDescription>();
		try { DoCreateAnswer(future); }
		catch (Exception ex) { future.Reject(ex); }
		return future;
	}

	/// <summary>
	/// Holds remote candidates received before the connection leaves New or Initializing.
	/// ProcessStateChange drains it when the state becomes Connecting.
	/// </summary>
	private List<RemoteCandidatePromise> EarlyRemoteCandidatePromises = new List<RemoteCandidatePromise>();
	/// <summary>
	/// Adds Remote Candidate to the Connection.
	/// </summary>
	/// <param name="remoteCandidate">Candidate that is added remotely.</param>
	/// <returns>Future resolved to a candidate.</returns>
	/// <exception cref="VALMEBEX.Exception">
	/// Thrown if the remote candidate is null.
	/// </exception>
	/// <module>Connection</module>
	public Future<Candidate> AddRemoteCandidate(Candidate remoteCandidate)
	{
		var remoteCandidatePromise = new RemoteCandidatePromise(remoteCandidate);
		// The state is read under ConnectionLock. Candidates that arrive in New or
		// Initializing are queued rather than processed.
		lock (ConnectionLock)
		{
		if (State == ConnectionState.New || State == ConnectionState.Initializing)
		{
			EarlyRemoteCandidatePromises.Add(remoteCandidatePromise);
			// check after adding to make ConnectionPeer thread synchronization easier
			if (State != ConnectionState.New && State != ConnectionState.Initializing)
			{
				// State changes also take ConnectionLock, so the state cannot change after the
				// first check and this is only a safeguard. The candidate is handled here, and the
				// clear also removes any other entries still queued.
				EarlyRemoteCandidatePromises.Clear();
				AddRemoteCandidatePromise(remoteCandidatePromise);
			}
		}
		else if (State != ConnectionState.Failing && State != ConnectionState.Failed)
		{
			// In Failing or Failed the candidate is dropped without processing. The returned
			// promise is then never resolved or rejected here.
			AddRemoteCandidatePromise(remoteCandidatePromise);
		}
		}
		return remoteCandidatePromise;
	}

	/// <summary>
	/// Adds RemoteCandidatePromise to the Connection.
	/// </summary>
	/// <param name="remoteCandidatePromise">RemoteCandidatePromise to be Added.</param>
	/// <module>Connection</module>
	private void AddRemoteCandidatePromise(RemoteCandidatePromise remoteCandidatePromise)
	{
		try
		{
			// Listeners are told about the candidate before the subclass adds it. An exception
			// from either call rejects the promise and does not propagate to the caller.
			RaiseRemoteCandidate(remoteCandidatePromise.RemoteCandidate);
			DoAddRemoteCandidate(remoteCandidatePromise, remoteCandidatePromise.RemoteCandidate);
		}
		catch (Exception ex) { remoteCandidatePromise.Reject(ex); }
	}

	/// <summary>
	/// Sets the Local SessionDescription.
	/// </summary>
	/// <param name="localDescription">SessionDescription to be set as local.</param>
	/// <returns>Future resolved to a SessionDescription.</returns>
	/// <exception cref="VALMEBEX.Exception">
	/// Thrown if local description is null.
	/// </exception>
	/// <module>Connection</module>
	public Future<SessionDescription> SetLocalDescription(SessionDescription localDescription)
	{
		var future = new Promise<SessionDescription>();
		try
		{
			// OnLocalDescription fires before the subclass applies the description, so it fires
			// even if applying later fails. A null description throws on the event argument access
			// and ends up as a rejection.
			RaiseLocalDescription(localDescription);
			DoSetLocalDescription(future, localDescription);
			Log.Debug(string.Format("Local session description ({0}):\r\n{1}", localDescription.Type.ToString().ToLower(), localDescription.SdpMessage.ToString()));
		}
		catch (Exception ex) { future.Reject(ex); }
		return future;
	}

	/// <summary>
	/// Sets the Remote SessionDescription.
	/// </summary>
	/// <param name="remoteDescription">SessionDescription to be set as remote.</param>
	/// <returns>Future resolved to a SessionDescription.</returns>
	/// <exception cref="VALMEBEX.Exception">
	/// Thrown if remote description is null.
	/// </exception>
	/// <module>Connection</module>
	public Future<SessionDescription> SetRemoteDescription(SessionDescription remoteDescription)
	{
		var future = new Promise<SessionDescription>();
		try
		{
			// OnRemoteDescription fires before the session ID and version checks, so it is also
			// raised for descriptions that are then rejected.
			RaiseRemoteDescription(remoteDescription);

			if (VerifySessionIdAndVersion(future, remoteDescription))
			{
				DoSetRemoteDescription(future, remoteDescription);
				Log.Debug(string.Format("Remote session description ({0}):\r\n{1}", remoteDescription.Type.ToString().ToLower(), remoteDescription.SdpMessage.ToString()));
			}
		}
		catch (Exception ex) { future.Reject(ex); }
		return future;
	}

	/// <summary>
	/// Verifies the session ID and version of a session description.
	/// </summary>
	/// <param name="promise">Promise to resolve with boolean.</param>
	/// <param name="remoteDescription">SessionDescription that is used to check the remote.</param>
	/// <module>Connection</module>
	private bool VerifySessionIdAndVersion(Promise<SessionDescription> promise, SessionDescription remoteDescription)
	{
		// The first remote description is always accepted. Each later one must keep the same
		// session ID and have a strictly higher version. For example, with version 3 current, a
		// new version 3 is rejected and version 4 is accepted.
		if (RemoteDescription != null)
		{
			var previousSessionId = RemoteDescription.SessionId;
			var newSessionId = remoteDescription.SessionId;
			var previousSessionVersion = RemoteDescription.SessionVersion;
			var newSessionVersion = remoteDescription.SessionVersion;

			// check for new id
			if (previousSessionId != newSessionId)
			{
				promise.Reject(new Exception(string.Format("Received new remote description with session id {0} and session version {1}, " +
					"but current remote description has id {2} and version {3}. Cannot set remote description.", newSessionId.ToString(), 
					newSessionVersion.ToString(), previousSessionId.ToString(), previousSessionVersion.ToString())));

				return false;
			}
			// check for old version
			else if (previousSessionVersion >= newSessionVersion)
			{
				promise.Reject(new Exception(string.Format("Received new remote description with session id {0} and session version {1}, " +
					"but current remote description has id {2} and version {3}. Cannot set remote description.", newSessionId.ToString(), 
					newSessionVersion.ToString(), previousSessionId.ToString(), previousSessionVersion.ToString())));

				return false;
			}
		}

		return true;
	}

	private SignallingState _SignallingState;
	/// <summary>
	/// Gets or sets the current Signalling state of the Connection.
	/// </summary>
	/// <module>Connection</module>
	/// <threadsafety static="true" instance="true" />
	/// <events>
	/// <event name="OnSignallingStateChange" cref="ConnectionBase" />
	/// </events>
	public SignallingState SignallingState
	{
		get { lock (ConnectionLock) return _SignallingState; }
		protected set
		{
			lock (ConnectionLock)
			{
				if (_SignallingState != value)
				{
					_SignallingState = value;

					var onSignallingStateChange = OnSignallingStateChange;
					// The event passes this rather than Instance, unlike the other events.
					if (onSignallingStateChange != null) onSignallingStateChange(this);
				}
			}
		}
	}

	/// <summary>
	/// Raised when signalling changes.
	/// </summary>
	/// <module>Connection</module>
	/// <events>
	/// <event name="OnSignallingStateChange" cref="ConnectionBase" />
	/// </events>
	public event Action1<ConnectionBase<TConnection>> OnSignallingStateChange;

	/// <summary>
	/// Processes the SessionDescription.
	/// </summary>
	/// <param name="description">SessionDescription that is being processed.</param>
    /// <param name="isLocalDescription">Determines if the given SessionDescription is the local or remote SessionDescription.</param>
	/// <module>Connection</module>
	/// <threadsafety static="true" instance="true" />
	protected Error ProcessDescription(SessionDescription description, bool isLocalDescription)
	{
		// The whole check and per-stream processing runs under ConnectionLock. Stream processing
		// therefore must not wait on another thread that needs this lock.
		lock (ConnectionLock)
		{
			var message = description.SdpMessage;
			if (message == null)
			{
				// The same LocalDescriptionError code is returned for both local and remote
				// descriptions. Only the message text says which one was empty.
				return new Error(ErrorCode.LocalDescriptionError, new Exception(string.Format("{0} session description is empty.", isLocalDescription ? "Local" : "Remote")));
			}

			var streams = Streams;
			var mediaDescriptions = message.MediaDescriptions;				
			if ((streams == null) || (streams.Length == 0))
			{
				return new Error(ErrorCode.ConnectionInvalidArchitecture, new Exception("At least one local stream is required for the connection to conduct signalling exchange."));
			}

			if ((mediaDescriptions == null) || (mediaDescriptions.Length == 0))
			{
				return new Error(ErrorCode.ConnectionInvalidArchitecture, new Exception("At least one media description is required for the connection to conduct signalling exchange."));
			}

			var streamCount = streams.Length;
			var mediaDescriptionCount = mediaDescriptions.Length;
			// Streams and media descriptions are paired by index, so both the counts and the order
			// must match. For example, 2 streams against 3 media descriptions is rejected before
			// any stream is processed.
			if (streamCount != mediaDescriptionCount)
			{
				return new Error(ErrorCode.ConnectionInvalidArchitecture, new Exception(string.Format("There is a mismatch between the number of local streams ({0}) and the number of media descriptions ({1}).", streamCount.ToString(), mediaDescriptionCount.ToString())));
			}

			for (var i = 0; i < streams.Length; i++)
			{
				var stream = streams[i];
				var mediaDescription = mediaDescriptions[i];

				var streamMediaType = VALMEBEX.IceLink.Sdp.MediaType.ToStreamType(mediaDescription.Media.MediaType);
				if (stream.Type != streamMediaType)
				{
					return new Error(ErrorCode.MediaTypeMismatch, new Exception(string.Format("There is a media type mismatch between the local stream at index {0} ({1}) and the media description at index {0} ({2}).", i.ToString(), stream.Type.ToString(), streamMediaType.ToString())));
				}

				// conduct stream independent processing
				var independentResult = ProcessSdpMediaDescription(stream, mediaDescription, i, isLocalDescription, description.Renegotiation);
				if (independentResult != null) return independentResult;

				// conduct media specific processing
				var streamResult = stream.ProcessSdpMediaDescription(message, mediaDescription, i, isLocalDescription, description.IsOffer, description.Renegotiation);
				// Processing stops at the first stream error, and later streams are left
				// unprocessed.
				if (streamResult != null) return streamResult;
			}

			return null;
		}
	}
}
}
