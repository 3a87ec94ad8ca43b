using System;

namespace VALMEBEX.IceLink.Rtp
{
	/// <summary>
	/// An RTP listener.
	/// </summary>
	internal class Listener
	{
		private static ILog _log = Log.GetLogger(typeof(Listener));

		private string _Id = Utility.GenerateId();
		private object _Lock;
		private MediaTransportState _State = MediaTransportState.New;
		private object _innerLocker = new object();
		private IDispatchQueue<InboundRtp> _ReceiveRtpDispatchQueue;
		private IDispatchQueue<InboundRtcp> _ReceiveRtcpDispatchQueue;
		private bool UseDispatchQueues = true;

		/// <summary>
		/// Fires when the listener receives RTP.
		/// </summary>
		public event Action1<InboundRtp> OnReceiveRtp;
		/// <summary>
		/// Fires when the listener receives RTCP.
		/// </summary>
		public event Action1<InboundRtcp> OnReceiveRtcp;
		/// <summary>
		/// Fires when the receiver's state changes.
		/// </summary>
		public event Action1<Listener> OnStateChange;

		/// <summary>
		/// A unique identifier for the listener.
		/// </summary>
		public string Id
		{
			get
			{
				return _Id;
			}
		}

		/// <summary>
		/// The list of media transports contained in this listener.
		/// </summary>
		public IMediaTransport[] MediaTransports { get; set; }

		/// <summary>
		/// The current media transport state.
		/// </summary>
		public MediaTransportState State
		{
			get
			{
				return _State;
			}
		}

		/// <summary>
		/// Constructs an RTP listener.
		/// </summary>
		/// <param name="lockObject">The lock object for serializing library execution.</param>
		/// <param name="videoTransport">The video media transport to encapsulate.</param>
		public Listener(object lockObject, VideoTransport videoTransport)
			: this(lockObject, new VideoTransport[] { videoTransport }, new AudioTransport[] { })
		{
		}

		/// <summary>
		/// Constructs an RTP listener.
		/// </summary>
		/// <param name="lockObject">The lock object for serializing library execution.</param>
		/// <param name="audioTransport">The audio media transport to encapsulate.</param>
		public Listener(object lockObject, AudioTransport audioTransport)
			: this(lockObject, new VideoTransport[] { }, new AudioTransport[] { audioTransport })
		{
		}

		/// <summary>
		/// Constructs an RTP listener.
		/// </summary>
		/// <param name="lockObject">The lock object for serializing library execution.</param>
		/// <param name="videoTransport">The video media transport to encapsulate.</param>
		/// <param name="audioTransport">The audio media transport to encapsulate.</param>
		public Listener(object lockObject, VideoTransport videoTransport, AudioTransport audioTransport)
			: this(lockObject, new VideoTransport[] { videoTransport }, new AudioTransport[] { audioTransport })
		{
		}

		/// <summary>
		/// Constructs an RTP listener.
		/// </summary>
		/// <param name="lockObject">The lock object for serializing library execution.</param>
		/// <param name="videoTransports">The video media transports to encapsulate.</param>
		/// <param name="audioTransports">The audio media transports to encapsulate.</param>
		public Listener(object lockObject, VideoTransport[] videoTransports, AudioTransport[] audioTransports)
		{
			_Lock = lockObject;

			//build list of sessions
			MediaTransports = new IMediaTransport[videoTransports.Length + audioTransports.Length];
			int count = 0;
			foreach (var videoTransport in videoTransports)
			{
				videoTransport.Listener = this;
				MediaTransports[count++] = videoTransport;
			}
			foreach (var audioTransport in audioTransports)
			{
				audioTransport.Listener = this;
				MediaTransports[count++] = audioTransport;
			}

			//create rtp receive queue
			_ReceiveRtpDispatchQueue = new DispatchQueue<InboundRtp>(DispatchReceiveRtp);

			//create rtcp receive queue
			_ReceiveRtcpDispatchQueue = new DispatchQueue<InboundRtcp>(DispatchReceiveRtcp);
		}

		/// <summary>
		/// Starts the listener.
		/// </summary>
		/// <returns>Whether or not the operation succeeded.</returns>
		public bool Start()
		{
			lock (_Lock)
			{
				switch (_State)
				{
					case MediaTransportState.Started:
					case MediaTransportState.Stopped:
						return false;
				}
				_State = MediaTransportState.Started;

				var onStateChange = OnStateChange;
				if (onStateChange != null)
				{
					onStateChange(this);
				}
			}
			return true;
		}

		/// <summary>
		/// Stops the listener.
		/// </summary>
		/// <returns>Whether or not the operation succeeded.</returns>
		public bool Stop()
		{
			lock (_Lock)
			{
				switch (_State)
				{
					case MediaTransportState.Stopped:
						return false;
				}
				_State = MediaTransportState.Stopped;

				var onStateChange = OnStateChange;
				if (onStateChange != null)
				{
					onStateChange(this);
				}
			}

			//shutdown receive queue
			_ReceiveRtpDispatchQueue.Destroy();

			//shutdown receive queue
			_ReceiveRtcpDispatchQueue.Destroy();

			_log.Debug(Id, string.Format("Listener shut down."));

			//release session reference
			MediaTransports = null;

			return true;
		}

		internal void ProcessRtp(InboundRtp rtp)
		{
			rtp.Buffer.Keep();
			if (UseDispatchQueues)
			{
				_ReceiveRtpDispatchQueue.Enqueue(rtp);
			}
			else
			{
				DispatchReceiveRtp(rtp);
			}
		}

		internal void ProcessRtcp(InboundRtcp rtcp)
		{
			foreach (var frame in rtcp.Frames)
			{
				frame.DataBuffer.Keep();
			}
			if (UseDispatchQueues)
			{
				_ReceiveRtcpDispatchQueue.Enqueue(rtcp);
			}
			else
			{
				DispatchReceiveRtcp(rtcp);
			}
		}

		private void DispatchReceiveRtp(InboundRtp rtp)
		{
			try
			{
				var onReceiveRtp = OnReceiveRtp;
				if (onReceiveRtp != null)
				{
					onReceiveRtp(rtp);
				}
			}
			finally
			{
				rtp.Buffer.Free();
			}
		}

		private void DispatchReceiveRtcp(InboundRtcp rtcp)
		{
			try
			{
				var onReceiveRtcp = OnReceiveRtcp;
				if (onReceiveRtcp != null)
				{
					onReceiveRtcp(rtcp);
				}
			}
			finally
			{
				foreach (var frame in rtcp.Frames)
				{
					frame.DataBuffer.Free();
				}
			}
		}
	}
}
