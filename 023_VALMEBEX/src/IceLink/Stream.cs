/*
 * Gives each stream an id, a type and a state machine, and lets a connection swap in a shared lock
 * so that stream and connection serialize on the same monitor. SetState checks the transition and
 * records the connect time while holding that lock. It then runs the ProcessStateChange hook and
 * the OnStateChange event after the lock is released. Stream adds direction flags derived from
 * LocalDirection and RemoteDirection, and encryption settings. It also holds the ICE, DTLS and
 * crypto values that UpdateProperties copies from the media description manager, plus the RTP and
 * RTCP core transports and a locked list of local candidates. StreamCollection finds streams by
 * type and class.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// The root of all streams: id, type, state and the lock the connection shares with it.
	/// </summary>
	[ComVisible(true)]
	public abstract class StreamBase : Dynamic
	{
		/// <summary>
		/// Starts as a private monitor; the StateLock setter can replace it so that the stream and
		/// its owner lock the same object. Only SetState locks on it here.
		/// </summary>
		private object _StateLock = new object();
		private StreamStateMachine _StateMachine = new StreamStateMachine();
		private string _Id = Utility.GenerateId();

		public string Id
		{
			get { return _Id; }
			internal set { _Id = value; }
		}

		public string ExternalId { get; set; }

		public string Tag { get; set; }

		public StreamType Type { get; private set; }

		public StreamState State
		{
			get { return _StateMachine.State; }
		}

		internal object StateLock
		{
			get { return _StateLock; }
			set
			{
				// Null and same-object assignments are ignored, so the lock never becomes null and
				// ProcessStateLockChange runs only on a real change.
				if (value != null && _StateLock != value)
				{
					_StateLock = value;
					ProcessStateLockChange();
				}
			}
		}

		internal string ConnectionId { get; set; }

		private string _MediaStreamIdentification;
		internal string MediaStreamIdentification
		{
			get { return _MediaStreamIdentification; }
			set
			{
				// The new value is stored before the hook runs, so an override sees it on the
				// property and gets the previous value as its argument. This includes a first set
				// from null.
				var oldValue = _MediaStreamIdentification;
				_MediaStreamIdentification = value;
				// String inequality compares by value, so assigning an equal string does not call
				// the hook.
				if (oldValue != value)
				{
					ProcessUpdateToMediaStreamIdentification(oldValue);
				}
			}
		}

		/// <summary>
		/// The tick count (ManagedStopwatch) at which the stream became connected, or -1.
		/// </summary>
		internal long ConnectedTimestamp { get; private set; } = -1;

		internal bool IsTerminatingOrTerminated
		{
			get
			{
				// State is read once, so all four comparisons test the same snapshot.
				var state = State;
				// This is true both while the stream is going down (Closing, Failing) and once it
				// is down (Closed, Failed).
				return state == StreamState.Closing || state == StreamState.Failing || state == StreamState.Closed || state == StreamState.Failed;
			}
		}

		public event Action0 OnStateChange;

		protected StreamBase(StreamType type)
		{
			Type = type;
		}

		protected virtual void ProcessStateLockChange()
		{
		}

		protected virtual void ProcessStateChange()
		{
		}

		protected internal virtual void ProcessUpdateToMediaStreamIdentification(string oldValue)
		{
		}

		internal abstract Error ProcessSdpMediaDescription(Sdp.Message sdpMessage, Sdp.MediaDescription sdpMediaDescription, int index, bool isLocalDescription, bool isOffer, bool isRenegotiation);

		/// <summary>
		/// Moves the stream to a new state; returns false when the transition is not allowed.
		/// </summary>
		internal virtual bool SetState(StreamState state)
		{
			// The transition and the connect timestamp are done together under the shared lock.
			lock (StateLock)
			{
				// A rejected transition returns false with no hook call, no event and no timestamp
				// change.
				if (!_StateMachine.Transition(state))
				{
					return false;
				}
				if (state == StreamState.Connected)
				{
					// This is overwritten on each accepted transition to Connected; it stays -1
					// until the first one.
					ConnectedTimestamp = ManagedStopwatch.GetTimestamp();
				}
			}
			// The hook and event run outside the lock, so handlers may call back into the stream
			// without holding StateLock. By then another thread may already have moved State on.
			ProcessStateChange();
			// The delegate is copied to a local so that an unsubscribe between the null check and
			// the call cannot make the call hit null.
			var onStateChange = OnStateChange;
			if (onStateChange != null)
			{
				onStateChange();
			}
			return true;
		}
	}

	/// <summary>
	/// A stream of a connection: direction, encryption and the transports it runs on.
	/// </summary>
	[ComVisible(true)]
	public abstract partial class Stream : StreamBase, IStream
	{
		/// <summary>
		/// The list doubles as its own lock for every read and write below.
		/// </summary>
		private List<Candidate> _LocalCandidates = new List<Candidate>();

		public abstract string Label { get; }

		public abstract StreamDirection Direction { get; }

		public abstract StreamDirection LocalDirection { get; set; }

		public abstract StreamDirection RemoteDirection { get; internal set; }

		public abstract Error ChangeDirection(StreamDirection newDirection);

		public abstract TransportInfo TransportInfo { get; }

		internal abstract StreamDirection DirectionCapabilities { get; }

		public event Action0 OnDirectionChange;

		public bool LocalSend
		{
			// The send and receive flags are views over LocalDirection. The setters rewrite it
			// through the subclass's abstract LocalDirection setter.
			get { return !StreamDirectionHelper.IsSendDisabled(LocalDirection); }
			set { LocalDirection = StreamDirectionHelper.SetSendDisabled(LocalDirection, !value); }
		}

		public bool LocalReceive
		{
			get { return !StreamDirectionHelper.IsReceiveDisabled(LocalDirection); }
			set { LocalDirection = StreamDirectionHelper.SetReceiveDisabled(LocalDirection, !value); }
		}

		public bool RemoteSend
		{
			get { return !StreamDirectionHelper.IsSendDisabled(RemoteDirection); }
		}

		public bool RemoteReceive
		{
			get { return !StreamDirectionHelper.IsReceiveDisabled(RemoteDirection); }
		}

		public bool Disabled { get; set; }

		public virtual bool UseSdes { get; set; }

		public bool UseDtls
		{
			// DTLS applies only when encryption is not disabled and SDES is not chosen, so UseSdes
			// and UseDtls are never both true.
			get { return EncryptionPolicy != EncryptionPolicy.Disabled && !UseSdes; }
		}

		public EncryptionPolicy EncryptionPolicy { get; set; }

		public EncryptionMode[] EncryptionModes { get; set; }

		public SdesPolicy SdesPolicy { get; set; }

		internal BundlePolicy BundlePolicy { get; set; }

		internal int Index { get; set; }

		internal bool Bundled { get; set; }

		internal IceRole IceRole { get; set; }

		internal IceParameters LocalIceParameters { get; set; }

		internal DtlsParameters LocalDtlsParameters { get; set; }

		internal IceParameters RemoteIceParameters { get; set; }

		internal DtlsParameters RemoteDtlsParameters { get; set; }

		public EncryptionMode EncryptionMode { get; internal set; }

		internal DataBuffer LocalCryptoKey { get; set; }

		internal DataBuffer LocalCryptoSalt { get; set; }

		internal DataBuffer RemoteCryptoKey { get; set; }

		internal DataBuffer RemoteCryptoSalt { get; set; }

		internal CoreTransport CoreTransportRtp { get; set; }

		internal CoreTransport CoreTransportRtcp { get; set; }

		internal CoreTransport BundleCoreTransport { get; set; }

		internal abstract MediaDescriptionManagerBase MediaDescriptionManager { get; }

		internal Candidate[] LocalCandidates
		{
			// This returns a copy taken under the lock; later adds or removals do not change an
			// array already handed out.
			get { lock (_LocalCandidates) { return _LocalCandidates.ToArray(); } }
		}

		protected Stream(StreamType type)
			: base(type)
		{
			// Streams require encryption unless the policy is changed after construction.
			EncryptionPolicy = EncryptionPolicy.Required;
		}

		protected void RaiseDirectionChange()
		{
			var onDirectionChange = OnDirectionChange;
			if (onDirectionChange != null)
			{
				onDirectionChange();
			}
		}

		internal void AddLocalCandidate(Candidate candidate)
		{
			lock (_LocalCandidates)
			{
				_LocalCandidates.Add(candidate);
			}
		}

		internal void EraseLocalCandidatesForComponent(int componentId)
		{
			lock (_LocalCandidates)
			{
				// Candidates without an SDP candidate attribute are always kept, whatever
				// componentId is given.
				_LocalCandidates.RemoveAll(c => c.SdpCandidateAttribute != null && c.SdpCandidateAttribute.ComponentId == componentId);
			}
		}

		/// <summary>
		/// Hands the stream's local DTLS parameters to the DTLS transports of its core transports.
		/// The local ICE parameters reach the gatherers when they are created.
		/// </summary>
		internal void AssignLocalParametersToCoreTransports()
		{
			// Both the RTP and the RTCP transport are visited. Either may be null, and nothing is
			// assigned while LocalDtlsParameters is null.
			foreach (var coreTransport in new[] { CoreTransportRtp, CoreTransportRtcp })
			{
				if (coreTransport != null && coreTransport.DtlsTransport != null && LocalDtlsParameters != null)
				{
					coreTransport.DtlsTransport.LocalParameters = LocalDtlsParameters;
				}
			}
		}

		internal abstract Sdp.MediaDescription CreateSdpMediaDescription(Sdp.Message sdpMessage, bool supportSdes, bool isOffer, bool isRenegotiation, BundlePolicy bundlePolicy);

		/// <summary>
		/// Takes over what the media description manager negotiated for this stream.
		/// </summary>
		internal void UpdateProperties(bool isRenegotiation, bool isOffer, bool isLocalDescription)
		{
			// Only the concrete MediaDescriptionManager holds negotiated values. Any other manager
			// type, or null, leaves every property unchanged.
			var manager = MediaDescriptionManager as MediaDescriptionManager;
			if (manager == null)
			{
				return;
			}
			// The ICE role is taken only when the processed description is an offer.
			if (isOffer)
			{
				IceRole = manager.IceRole;
			}
			EncryptionMode = manager.EncryptionMode;
			LocalCryptoKey = manager.LocalCryptoKey;
			LocalCryptoSalt = manager.LocalCryptoSalt;
			RemoteCryptoKey = manager.RemoteCryptoKey;
			RemoteCryptoSalt = manager.RemoteCryptoSalt;
			// Keys, salts and mode are taken for every description. Remote ICE and DTLS parameters
			// are taken only from a remote description.
			if (!isLocalDescription)
			{
				RemoteIceParameters = manager.RemoteIceParameters;
				RemoteDtlsParameters = manager.RemoteDtlsParameters;
			}
		}

		/// <summary>
		/// The address of the default local candidate of a core transport, or null before one is gathered.
		/// </summary>
		internal TransportAddress ObtainLikelyTransportAddress(CoreTransport coreTransport)
		{
			// This returns null when there is no transport or gatherer yet, and also when the
			// gatherer has no default local candidate.
			if (coreTransport == null || coreTransport.Gatherer == null)
			{
				return null;
			}
			var candidate = coreTransport.Gatherer.DefaultLocalCandidate;
			return candidate == null ? null : candidate.TransportAddress;
		}

		internal virtual void Close()
		{
		}

		protected internal virtual void ProcessCachedSettings()
		{
		}

		protected internal virtual void ProcessBundledStateChanged(bool bundled)
		{
			// The base only records the flag, so an override that skips base leaves Bundled stale.
			Bundled = bundled;
		}

	}

}

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// The streams of a connection.
	/// </summary>
	[ComVisible(true)]
	public class StreamCollection : Collection<Stream, StreamCollection>
	{
		protected override Stream[] ArrayFromList(List<Stream> list)
		{
			return list.ToArray();
		}

		protected override StreamCollection CreateCollection()
		{
			return new StreamCollection();
		}

		/// <summary>
		/// Gets the first stream of the given type, or null.
		/// </summary>
		public TStream GetByType<TStream>(StreamType type) where TStream : Stream
		{
			// Values are scanned in collection order; the first stream whose type and class both
			// match wins.
			foreach (var stream in Values)
			{
				if (stream.Type == type && stream is TStream)
				{
					return (TStream)stream;
				}
			}
			return null;
		}

		/// <summary>
		/// Gets every stream of the given type.
		/// </summary>
		public List<TStream> GetManyByType<TStream>(StreamType type) where TStream : Stream
		{
			var streams = new List<TStream>();
			foreach (var stream in Values)
			{
				// A stream with the right StreamType but a different class is skipped.
				if (stream.Type == type && stream is TStream)
				{
					streams.Add((TStream)stream);
				}
			}
			return streams;
		}
	}
}
