using System;
using System.Linq;
using VALMEBEX.IceLink.Rtp;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// Generic base abstract class for <see cref="IMediaTransport"/>.
	/// </summary>
	internal abstract class MediaTransport<TFrame, TBuffer, TBufferCollection, TFormat, TFormatCollection> : IMediaTransport
		where TFrame : MediaFrame<TBuffer, TBufferCollection, TFormat, TFrame>
		where TBuffer : MediaBuffer<TFormat, TBuffer>
		where TBufferCollection : MediaBufferCollection<TBuffer, TBufferCollection, TFormat>
		where TFormat : MediaFormat<TFormat>
		where TFormatCollection : MediaFormatCollection<TFormat, TFormatCollection>
	{
		#region Abstract Methods

		/// <summary>
		/// Delegate <see cref="MediaTransport{TFrame, TBuffer, TBufferCollection, TFormat, TFormatCollection}.Start"/> to derived class.
		/// </summary>
		/// <returns>True if successfully started, false otherwise.</returns>
		public abstract bool DoStart();

		/// <summary>
		/// Delegate <see cref="MediaTransport{TFrame, TBuffer, TBufferCollection, TFormat, TFormatCollection}.Stop"/> to derived class.
		/// </summary>
		/// <returns>True if successfully stopped, false otherwise.</returns>
		public abstract bool DoStop();

		/// <summary>
		/// Delegate <see cref="MediaTransport{TFrame, TBuffer, TBufferCollection, TFormat, TFormatCollection}.SendFrame"/> to derived class.
		/// </summary>
		/// <param name="frame">The frame.</param>
		/// <returns>Return code; negative indicates failure.</returns>
		public abstract int DoSendFrame(TFrame frame);

		/// <summary>
		/// Delegate <see cref="MediaTransport{TFrame, TBuffer, TBufferCollection, TFormat, TFormatCollection}.SendControlFrames"/> to derived class.
		/// </summary>
		/// <param name="controlFrames">The control frames.</param>
		/// <returns>Return code; negative indicates failure.</returns>
		public abstract int DoSendControlFrames(MediaControlFrame[] controlFrames);

		#endregion

		#region IMediaTransport Members

		/// <summary>
		/// Get or set the connection id.
		/// </summary>
		public string ConnectionId
		{
			get;
			set;
		}

		/// <summary>
		/// Get the unique id for the transport.
		/// </summary>
		public string Id
		{
			get { return _Id; }
		}
		private string _Id = Utility.GenerateId();

		/// <summary>
		/// Get the transport state.
		/// </summary>
		public MediaTransportState State
		{
			get { return _State; }
		}
		protected MediaTransportState _State = MediaTransportState.New;

		/// <summary>
		/// Get or set the media stream type.
		/// </summary>
		public StreamType MediaStreamType
		{
			get;
			set;
		}

		/// <summary>
		/// Get or set the media stream id.
		/// </summary>
		public string StreamId
		{
			get;
			set;
		}

		/// <summary>
		/// Fires when the media transport state changes.
		/// </summary>
		public event Action1<IMediaTransport> OnStateChange;

		/// <summary>
		/// Get the transport parameters.
		/// </summary>
		public IParameters Parameters
		{
			get { return _Parameters; }
		}

		/// <summary>
		/// Get the transport format parameters.
		/// </summary>
		public IFormatParameters<TFormat> FormatParameters
		{
			get { return _Parameters; }
		}

		public void SetParameters(VALMEBEX.IceLink.Rtp.Parameters<TFormat, TFormatCollection> parameters)
		{
			_Parameters = parameters;
		}
		private VALMEBEX.IceLink.Rtp.Parameters<TFormat, TFormatCollection> _Parameters;


		private ExtensionParameters _ExtensionParameters = new ExtensionParameters();

		/// <summary>
		/// Get the transport extension parameters.
		/// </summary>
		public IExtensionParameters ExtensionParameters
		{
			get { return _ExtensionParameters; }
		}

		/// <summary>
		/// Get or set the maximum input bitrate.
		/// </summary>
		public int MaxInputBitrate { get; set; }

		/// <summary>
		/// The lock shared with the owner of the transport.
		/// </summary>
		protected object _Lock;

		/// <summary>
		/// Initializes a new instance of the transport.
		/// </summary>
		/// <param name="lockObject">The lock object.</param>
		public MediaTransport(object lockObject)
		{
			// This lock is shared with the owner, so Start and Stop are serialized with the
			// owner's own work under the same object.
			_Lock = lockObject;
		}

		/// <summary>
		/// Start the transport.
		/// </summary>
		/// <returns>True if successfully started, false otherwise.</returns>
		public bool Start()
		{
			lock (_Lock)
			{
				// Start is a no-op returning false when the transport is already Started or
				// Starting. From New, Failed or Stopped it runs again.
				if (_State != MediaTransportState.Started && _State != MediaTransportState.Starting)
				{
					// State moves to Starting before DoStart runs, so handlers see the transition
					// while startup is in progress.
					RaiseStateChange(MediaTransportState.Starting);

					if (DoStart())
					{
						RaiseStateChange(MediaTransportState.Started);
						return true;
					}

					// A false result from DoStart leaves the transport Failed, and a later Start
					// may retry.
					RaiseStateChange(MediaTransportState.Failed);
				}
				return false;
			}
		}

		/// <summary>
		/// Stop the transport.
		/// </summary>
		/// <returns>True if successfully stopped, false otherwise.</returns>
		public bool Stop()
		{
			lock (_Lock)
			{
				// Only a Started transport can stop. Any other state returns false without raising
				// an event.
				if (_State == MediaTransportState.Started)
				{
					RaiseStateChange(MediaTransportState.Stopping);
				}
				else
				{
					return false;
				}
			}

			// The lock is released while waiting so in-flight sends can finish. Once the state is
			// Stopping, new sends return SendFrameErrorNotStarted. The loop polls every 10 ms with
			// no timeout, so a send that never returns blocks Stop.
			while (_SendingFrame || _SendingControlFrame || _ResendingPacket)
			{
				ManagedThread.Sleep(10);
			}

			lock (_Lock)
			{
				try
				{
					// Whether DoStop returns true, returns false or throws, the finally block
					// still moves the state to Stopped.
					if (DoStop())
					{
						Log.Debug(string.Format("MediaTransport {0} shut down gracefully.", Id));
						return true;
					}
					else
					{
						Log.Debug(string.Format("MediaTransport {0} requires force shut down.", Id));
						return false;
					}
				}
				finally
				{
					RaiseStateChange(MediaTransportState.Stopped);
				}
			}
		}
		private volatile bool _ResendingPacket;

		/// <summary>
		/// Get the success return code for a call to <see cref="SendFrame(TFrame)"/>.
		/// </summary>
		public static int SendFrameSuccess
		{
			// 0 means success, and every error code below is a distinct negative value. Callers
			// test for a negative result or compare against these codes.
			get { return 0; }
		}

		/// <summary>
		/// Get the error return code for a call to <see cref="SendFrame(TFrame)"/> indicating that <see cref="MediaTransport{TFrame, TBuffer, TBufferCollection, TFormat, TFormatCollection}.Start"/> must be called successfully before
		/// adding frames.
		/// </summary>
		public static int SendFrameErrorNotStarted
		{
			get { return -1; }
		}

		/// <summary>
		/// Get the error return code for a call to <see cref="SendFrame(TFrame)"/> indicating that there is no encryption context.
		/// </summary>
		public static int SendFrameErrorNoEncryptionContext
		{
			get { return -2; }
		}
		
		/// <summary>
		/// Get the error return code for a call to <see cref="SendFrame(TFrame)"/> indicating that the frame must
		/// contain at least a primary buffer.
		/// </summary>
		public static int SendFrameErrorNoBuffers
		{
			get { return -3; }
		}

		/// <summary>
		/// Get the error return code for a call to <see cref="SendFrame(TFrame)"/> indicating that the frame could not be packetized.
		/// </summary>
		public static int SendFrameErrorNoPacketizedBuffers
		{
			get { return -4; }
		}

		/// <summary>
		/// Get the error return code for a call to <see cref="SendFrame(TFrame)"/> indicating that the frame could not be encrypted.
		/// </summary>
		public static int SendFrameErrorEncryptionFailed
		{
			get { return -5; }
		}

		/// <summary>
		/// Get the error return code for a call to <see cref="SendFrame(TFrame)"/> indicating that the packet is missing a synchronization source.
		/// </summary>
		public static int SendFrameErrorNoSynchronizationSource
		{
			get { return -6; }
		}

		/// <summary>
		/// Get the error return code for a call to <see cref="SendFrame(TFrame)"/> indicating that the packet is missing RTP headers.
		/// </summary>
		public static int SendFrameErrorMissingRtpHeaders
		{
			get { return -7; }
		}

		/// <summary>
		/// Get the error return code for a call to <see cref="SendFrame(TFrame)"/> indicating that the packet uses an unknown
		/// payload type for the direction it is traveling.
		/// </summary>
		public static int SendFrameErrorUnknownPayloadType
		{
			get { return -8; }
		}

		/// <summary>
		/// Get the error return code for a call to <see cref="SendFrame(TFrame)"/> indicating that the packet's RTP header is malformed.
		/// </summary>
		public static int SendFrameErrorMalformedRtpHeader
		{
			get { return -9; }
		}

		/// <summary>
		/// Get the error return code for a call to <see cref="SendFrame(TFrame)"/> indicating that the packet's forward error correction failed.
		/// </summary>
		public static int SendFrameErrorFecFailure
		{
			get { return -10; }
		}

		/// <summary>
		/// Get the error return code for a call to <see cref="SendFrame(TFrame)"/> indicating that the packet is missing a timestamp.
		/// </summary>
		public static int SendFrameErrorNoTimestamp
		{
			get { return -11; }
		}

		/// <summary>
		/// Get the error return code for a call to <see cref="SendFrame(TFrame)"/> indicating that the packet is using an unknown
		/// synchronization source (see <see cref="Parameters"/>).
		/// </summary>
		public static int SendFrameErrorUnknownSynchronizationSource
		{
			get { return -12; }
		}

		/// <summary>
		/// Get the error return code for a call to <see cref="SendFrame(TFrame)"/> indicating that the packet was dropped due to a rate limit.
		/// </summary>
		public static int SendFrameErrorRateLimited
		{
			get { return -13; }
		}

		/// <summary>
		/// Add a frame for transmission.
		/// </summary>
		/// <param name="frame">The frame to transmit.</param>
		/// <returns>Return code; negative indicates failure.</returns>
		public int SendFrame(TFrame frame)
		{
			// The state is checked once before raising the flag and again after. A Stop that
			// switches to Stopping in between is caught by the second check, and Stop's wait loop
			// sees the flag while a send is in flight. No lock is taken here.
			if (_State == MediaTransportState.Started)
			{
				_SendingFrame = true;
				try
				{
					if (_State == MediaTransportState.Started)
					{
						return DoSendFrame(frame);
					}
				}
				finally
				{
					_SendingFrame = false;
				}
			}

			// This code is also returned when the state changed between the two checks.
			return SendFrameErrorNotStarted;
		}
		private volatile bool _SendingFrame = false;

		/// <summary>
		/// Raise
		/// <see cref="MediaTransport{TFrame, TBuffer, TBufferCollection, TFormat, TFormatCollection}.OnReceiveFrame"/>.
		/// </summary>
		/// <param name="frame">The frame.</param>
		protected virtual void ReceiveFrame(TFrame frame)
		{
			// Handlers run on the caller's thread. The delegate is copied first so a concurrent
			// unsubscribe cannot cause a null invocation.
			var onReceiveFrame = OnReceiveFrame;
			if (onReceiveFrame != null)
			{
				onReceiveFrame(frame);
			}
		}

		/// <summary>
		/// Fires when a frame has been received. If the frame contains buffers
		/// with packet collections, those packet collections will be populated
		/// with received packets.
		///	NOTE: Transmitting frames from within this event will result in a deadlock.
		/// </summary>
		public event Action1<TFrame> OnReceiveFrame;

		/// <summary>
		/// Add control frames for transmission.
		/// </summary>
		/// <param name="controlFrames">The control frames.</param>
		/// <returns>Return code; negative indicates failure.</returns>
		public int SendControlFrames(MediaControlFrame[] controlFrames)
		{
			// Uses the same double check and in-flight flag as SendFrame, for the same reason.
			if (_State == MediaTransportState.Started)
			{
				_SendingControlFrame = true;
				try
				{
					if (_State == MediaTransportState.Started)
					{
						return DoSendControlFrames(controlFrames);
					}
				}
				finally
				{
					_SendingControlFrame = false;
				}
			}

			return SendFrameErrorNotStarted;
		}
		private volatile bool _SendingControlFrame = false;

		/// <summary>
		/// Raise
		/// <see cref="MediaTransport{TFrame, TBuffer, TBufferCollection, TFormat, TFormatCollection}.OnReceiveControlFrames"/>.
		/// </summary>
		/// <param name="controlFrames">The control frames.</param>
		protected virtual void ReceiveControlFrames(MediaControlFrame[] controlFrames)
		{
			// The delegate is copied before invoking, for the same reason as in ReceiveFrame.
			var onReceiveControlFrames = OnReceiveControlFrames;
			if (onReceiveControlFrames != null)
			{
				onReceiveControlFrames(controlFrames);
			}
		}

		/// <summary>
		/// Fires when a rtcp control frame has been received.
		///	NOTE: Transmitting control frames from within this event will result in a deadlock.
		/// </summary>
		public event Action1<MediaControlFrame[]> OnReceiveControlFrames;



		/// <summary>
		/// Get whether or not the media transport has a remote synchronization
		/// source with the given value.
		/// </summary>
		/// <param name="synchronizationSource">The synchronization source value.</param>
		/// <returns>True if there is a remote synchronization source with the given value, false otherwise.</returns>
		public bool HasRemoteSynchronizationSource(long synchronizationSource)
		{
			// Returns false until SetParameters has supplied parameters.
			return Parameters != null && Parameters.HasRemoteSynchronizationSource(synchronizationSource);
		}

		#endregion

		#region Protected Methods

		/// <summary>
		/// Triger <see cref="MediaTransport{TFrame, TBuffer, TBufferCollection, TFormat, TFormatCollection}.OnStateChange"/> event.
		/// </summary>
		/// <param name="state">The state change.</param>
		protected void RaiseStateChange(MediaTransportState state)
		{
			// State is assigned before handlers run, so a handler reading State sees the new
			// value. Handlers receive the transport itself, not the state.
			_State = state;
			var onStateChange = OnStateChange;
			if (onStateChange != null)
			{
				onStateChange(this);
			}
		}

		#endregion
	}
}
