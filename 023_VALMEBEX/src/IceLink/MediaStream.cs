/*
 * Implements the generic core of a media stream that sits between local pipeline elements and an
 * RTP transport. Frames pushed by its inputs are cut down to one packetized buffer, tagged for a
 * limited time with RTP stream ID and MID values, and sent. Frames arriving from the transport are
 * matched by SSRC, RTP stream ID and format to an output element. SDP creation and processing go
 * through payload-type registration, a local and a remote format registry, and a media description
 * manager whose results are copied back into stream properties. Negotiated formats feed a locked
 * list of enabled and disabled send formats that can be switched asynchronously.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Text;
using VALMEBEX;
using VALMEBEX.IceLink;
using VALMEBEX.IceLink.Rtp;
using VALMEBEX.IceLink.Srtp;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// An abstract media stream encapsulating the types of the
    /// stream (the <c>T</c> type arguments). These type
	/// arguments inform the inner workings of the stream allowing type
	/// safety to be enforced at compile-time.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public abstract partial class MediaStream<TIOutput, TIOutputCollection, TIInput, TIInputCollection, TIElement, TSource, TSink, TPipe, TTrack, TBranch, TFrame, TBuffer, TBufferCollection, TFormat, TFormatCollection> : MediaStreamBase, IMediaInput<TIOutput, TIInput, TFrame, TBuffer, TBufferCollection, TFormat>, IMediaOutput<TIOutput, TIInput, TFrame, TBuffer, TBufferCollection, TFormat>, ISynchronizableStream
        where TIOutput : class, IMediaOutput<TIOutput, TIInput, TFrame, TBuffer, TBufferCollection, TFormat>, TIElement
		where TIOutputCollection : IMediaOutputCollection<TIOutput, TIInput, TFrame, TBuffer, TBufferCollection, TFormat, TIOutputCollection>
		where TIInput : class, IMediaInput<TIOutput, TIInput, TFrame, TBuffer, TBufferCollection, TFormat>, TIElement
		where TIInputCollection : IMediaInputCollection<TIOutput, TIInput, TFrame, TBuffer, TBufferCollection, TFormat, TIInputCollection>
        where TIElement : IMediaElement
		where TSource : TIOutput
		where TSink : TIInput
        where TPipe : TIInput
		where TTrack : MediaTrack<TIOutput, TIOutputCollection, TIInput, TIInputCollection, TIElement, TSource, TSink, TPipe, TTrack, TBranch, TFrame, TBuffer, TBufferCollection, TFormat>
		where TBranch : MediaBranch<TIOutput, TIOutputCollection, TIInput, TIInputCollection, TIElement, TSource, TSink, TPipe, TTrack, TBranch, TFrame, TBuffer, TBufferCollection, TFormat>, TIElement
		where TFrame : MediaFrame<TBuffer, TBufferCollection, TFormat, TFrame>
		where TBuffer : MediaBuffer<TFormat, TBuffer>
		where TBufferCollection : MediaBufferCollection<TBuffer, TBufferCollection, TFormat>
		where TFormat : MediaFormat<TFormat>
		where TFormatCollection : MediaFormatCollection<TFormat, TFormatCollection>
	{
        // One such field exists per closed generic type, but each is obtained for the same open
        // generic type definition, so all stream kinds share one logger identity.
        private static ILog _log = Log.GetLogger(typeof(MediaStream<,,,,,,,,,,,,,,>));

        private SimulcastMode _SimulcastMode;
        private ProcessFramePolicy _ProcessPolicy;
        // Created lazily the first time ProcessFramePolicy is set to Asynchronous. It stays alive
        // if the policy is switched back, and only Destroy tears it down.
        private IDispatchQueue<TFrame> _DispatchQueue;
        // The local registry holds the formats this stream offers, with their assigned payload
        // types, and is rebuilt by RegisterPayloadTypes. The remote registry holds formats parsed
        // from the last remote description. A non-empty remote registry switches payload-type
        // assignment from allocating numbers to adopting the remote numbers.
        private TFormatCollection _LocalFormatRegistry;
        private TFormatCollection _RemoteFormatRegistry;
        // Set by the first CreateSdpMediaDescription call and never cleared. After that, policy
        // setters refuse to turn disabled features back on, and the lazily built RED/FEC and NACK
        // configs stop consulting their policies.
        private bool _StartedOriginalNegotiation;
        // Formats keyed by their RegisteredPayloadType. The first format stored for a number wins,
        // because AddLocalFormat adds a format only when its number is not yet registered.
        // GetRegisteredFormat searches it linearly.
        private List<TFormat> _PayloadTypeRegistry = new List<TFormat>();
        // Enabled and disabled send formats; a format is in at most one of the two lists.
        // Negotiated formats are appended to the enabled list only when absent from both lists, so
        // a format the application disabled stays disabled across renegotiation. Both lists are
        // guarded by _InputFormatsLock.
        private List<TFormat> _InputFormats = new List<TFormat>();
        private List<TFormat> _DisabledInputFormats = new List<TFormat>();
        private object _InputFormatsLock = new object();

        //
        // protected
        //

		/// <summary>
		/// Gets a format array from the given format list.
        /// </summary>
        protected abstract TFormat[] FormatArrayFromList(List<TFormat> formatList);
		/// <summary>
		/// Gets an input array from the given input list.
        /// </summary>
        protected abstract TIInput[] InputArrayFromList(List<TIInput> inputList);
		/// <summary>
		/// Gets an output array from the given output list.
		/// </summary>
		protected abstract TIOutput[] OutputArrayFromList(List<TIOutput> outputList);
		/// <summary>
		/// Creates an input collection with the given output.
		/// </summary>
		protected abstract TIInputCollection CreateInputCollection(TIOutput output);
		/// <summary>
		/// Creates an output collection with the given input.
		/// </summary>
		protected abstract TIOutputCollection CreateOutputCollection(TIInput input);
		/// <summary>
		/// Creates a new format collection.
		/// </summary>
		protected abstract TFormatCollection CreateMediaFormatCollection();
		/// <summary>
		/// Creates a RED format.
		/// </summary>
		protected abstract TFormat CreateRedFormat();
		/// <summary>
		/// Creates a ULPFEC format.
		/// </summary>
		protected abstract TFormat CreateUlpFecFormat();
		/// <summary>
		/// Creates a format with the given parameters.
		/// </summary>
		protected abstract TFormat CreateFormat(VALMEBEX.IceLink.Sdp.Rtp.MapAttribute attribute, VALMEBEX.IceLink.Sdp.FormatParametersAttribute formatParametersAttribute);
		/// <summary>
		/// Creates a format with the given parameters.
		/// </summary>
		protected abstract TFormat CreateFormat(string name, int clockRate, string parameters, int payloadType);

		/// <summary>
		/// Gets whether or not the source is muted.
		/// </summary>
		protected abstract bool GetInputSourceMuted(TIOutput input);
		/// <summary>
		/// Sets whether or not the source is muted.
		/// </summary>
		protected abstract void SetInputSourceMuted(TIOutput input, bool value);
		/// <summary>
		/// Gets whether or not the sink is muted.
		/// </summary>
		protected abstract bool GetOutputSinkMuted(TIInput output);
		/// <summary>
		/// Sets whether or not the sink is muted.
		/// </summary>
		protected abstract void SetOutputSinkMuted(TIInput output, bool value);

		//
		// public
		//

		/// <summary>
		/// Gets or sets simulcast mode.
		/// </summary>
		public override SimulcastMode SimulcastMode
		{
			get { return _SimulcastMode; }
			set
			{
				_SimulcastMode = value;
				// RtpStreamId simulcast needs the RID and repaired RID header extensions, so this
				// mode puts both up for negotiation. Every other mode switches both off,
				// overriding whatever was assigned to those policies directly before.
				if (_SimulcastMode == SimulcastMode.RtpStreamId)
				{
					this.SdesRtpStreamIdPolicy = MediaHeaderExtensionPolicy.Negotiated;
					this.SdesRepairedRtpStreamIdPolicy = MediaHeaderExtensionPolicy.Negotiated;
				}
				else
				{
					this.SdesRtpStreamIdPolicy = MediaHeaderExtensionPolicy.Disabled;
					this.SdesRepairedRtpStreamIdPolicy = MediaHeaderExtensionPolicy.Disabled;
				}
			}
		}
		// Holds -1 until assigned internally, and is copied unchanged into the local description
		// requirements.
		private int _SimulcastDraftVersion = -1;
        internal int SimulcastDraftVersion
        {
            get { return _SimulcastDraftVersion; }
            set { _SimulcastDraftVersion = value; }
        }

		/// <summary>
		/// The policy for processing frames.
		/// </summary>
		public ProcessFramePolicy ProcessFramePolicy
		{
			get { return _ProcessPolicy; }
			set
			{
				// The queue is built once and reused on later switches to Asynchronous. Its
				// callback runs the same synchronous send path and then frees every buffer, even
				// if processing throws. This balances the Keep calls that ProcessFrame makes
				// before enqueuing.
				if (value == ProcessFramePolicy.Asynchronous && _DispatchQueue == null)
				{
					_DispatchQueue = new DispatchQueue<TFrame>((TFrame frame) =>
						{
							try
							{
								ProcessFrameSync(frame);
							}
							finally
							{
								foreach (var buffer in frame.Buffers)
								{
									buffer.Free();
								}
							}
						}
					);
				}
				_ProcessPolicy = value;
			}
		}

		// The largest frame sizes seen so far on send and receive. They are stored landscape
		// (width not below height) and compared by area, and PopulateInfo reports whichever is
		// larger.
		private Size _MaxSendVideoSize = new Size();
        private Size _MaxReceiveVideoSize = new Size();

        private BandwidthAdaptationPolicy _BandwidthAdaptationPolicy = BandwidthAdaptationPolicy.Disabled;
        /// <summary>
        /// The bandwidth adaptation policy.
        /// </summary>
		public BandwidthAdaptationPolicy BandwidthAdaptationPolicy
		{
			get { return _BandwidthAdaptationPolicy; }
			set
			{
				// The change event fires only when the value really differs, but the related
				// header-extension and REMB policies are reapplied on every assignment.
				var changed = (_BandwidthAdaptationPolicy != value);
				_BandwidthAdaptationPolicy = value;
                if (value == BandwidthAdaptationPolicy.Enabled)
				{
                    // Enabling adaptation puts absolute send time (sent from this side) and REMB
                    // up for negotiation. The REMB setter logs and ignores this upgrade once the
                    // first description exists, so REMB only follows when this is set early.
                    // Values other than Enabled and Disabled leave both policies unchanged.
                    AbsoluteSenderTimeLocalDirection = StreamDirection.SendOnly;
                    this.AbsoluteSenderTimePolicy = MediaHeaderExtensionPolicy.Negotiated;
					this.RembPolicy = RembPolicy.Negotiated;
				}
				else if (value == BandwidthAdaptationPolicy.Disabled)
				{
					this.AbsoluteSenderTimePolicy = MediaHeaderExtensionPolicy.Disabled;
					this.RembPolicy = RembPolicy.Disabled;
				}
				if (changed)
				{
				    // The delegate is copied to a local before the null check so a handler removed
				    // concurrently cannot cause a null call. Handler exceptions are logged and
				    // never reach the setter's caller.
				    var onBandwidthAdaptationPolicyChange = OnBandwidthAdaptationPolicyChange;
				    if (onBandwidthAdaptationPolicyChange != null)
				    {
				        try
				        {
				            onBandwidthAdaptationPolicyChange(this);
				        }
				        catch (Exception ex)
				        {
				            _log.Error("Exception occurred while raising bandwidth adaptation policy change to the application code for media stream " + Id + ".", ex);
				        }
				    }
				}
            }
		}
		internal event Action1<Stream> OnBandwidthAdaptationPolicyChange;

		private bool _Paused;
		// Recomputes the paused flag from the inputs: the stream counts as paused when no input is
		// unpaused, which includes having no inputs at all. OnPausedChange fires only on a
		// transition, so merely reading Paused can raise the event.
		private bool UpdatePaused()
		{
			var paused = true;
			foreach (var input in Inputs)
			{
				if (input.Paused == false)
				{
					paused = false;
					break;
				}
			}
			if (_Paused != paused)
			{
				_Paused = paused;
				RaisePausedChange();
			}
			return paused;
		}
		/// <summary>
		/// Raises the paused change event.
		/// </summary>
		protected void RaisePausedChange()
		{
			var onPausedChange = OnPausedChange;
			if (onPausedChange != null)
			{
				onPausedChange();
			}
		}
		/// <summary>
		/// Gets whether or not this stream is paused.
		/// </summary>
		public bool Paused
		{
			get { return UpdatePaused(); }
		}

		/// <summary>
		/// Gets whether or not this stream is persistent.
		/// </summary>
		public bool Persistent
		{
			get { return false; }
		}

		/// <summary>
		/// Fired when a frame is received.
		/// </summary>
		public event Action1<TFrame> OnProcessFrame;
		/// <summary>
		/// Fired after a frame has been processed.
		/// </summary>
		public event Action1<TFrame> OnProcessedFrame;
		/// <summary>
		/// Fired before the frame is sent.
		/// </summary>
		public event Action1<TFrame> OnSendFrame;
		/// <summary>
		/// Fired before the frame is received.
		/// </summary>
		public event Action1<TFrame> OnReceiveFrame;
		/// <summary>
		/// Fired before a frame is raised.
		/// </summary>
		public event Action1<TFrame> OnRaiseFrame;
		/// <summary>
		/// Fired after a frame has been raised.
		/// </summary>
		public event Action1<TFrame> OnRaisedFrame;

		/// <summary>
		/// Fired when control frames are processed.
		/// </summary>
		public event Action1<MediaControlFrame[]> OnProcessControlFrames;
		/// <summary>
		/// Fired when control frames are raised.
		/// </summary>
		public event Action1<MediaControlFrame[]> OnRaiseControlFrames;

		/// <summary>
		/// Fired when the paused state is changed.
		/// </summary>
		public event Action0 OnPausedChange;

		/// <summary>
		/// Gets the most recently assigned local media for the current
		/// session description.
		/// </summary>
		public LocalMedia LocalMedia
		{
			get { return _LocalMedia; }
            protected set
			{
				// Assigning local media also adopts its ID as the local canonical name. Assigning
				// null keeps the previous canonical name.
				_LocalMedia = value;
				if (value != null)
				{
					this.LocalCanonicalName = value.Id;
				}
			}
		}
		/// <summary>
		/// Gets the most recently sent remote media for the current
		/// session description.
		/// </summary>
		public RemoteMedia RemoteMedia { get; protected set; }
		/// <summary>
		/// Gets the local track.
		/// </summary>
		public TTrack LocalTrack { get; protected set; }
		/// <summary>
		/// Gets the remote track.
		/// </summary>
		public TTrack RemoteTrack { get; protected set; }

        /// <summary>
        /// Gets or sets the local description media ID.
        /// </summary>
        public string LocalDescriptionMediaId { get; set; }
		/// <summary>
		/// Gets the remote description media ID.
		/// </summary>
		public string RemoteDescriptionMediaId { get { return _MediaStreamMediaDescriptionManager.RemoteDescriptionMediaId; } }
        /// <summary>
        /// Gets or sets the local description track ID.
        /// </summary>
        public string LocalDescriptionTrackId { get; set; }
		/// <summary>
		/// Gets the remote description track ID.
		/// </summary>
		public string RemoteDescriptionTrackId { get { return _MediaStreamMediaDescriptionManager.RemoteDescriptionTrackId; } }

        /// <summary>
        /// Indicates whether or not input synchronization is disabled.
        /// </summary>
        public bool InputSynchronizationDisabled { get; set; }

		/// <summary>
		/// Indicates whether or not output synchronization is disabled.
		/// </summary>
		public bool OutputSynchronizationDisabled { get; set; }

		internal Rtp.Transport<TFrame, TBuffer, TBufferCollection, TFormat, TFormatCollection> RtpTransport
		{
			get { return _RtpTransport; }
			set
			{
				// When the transport is swapped, the old transport's control-frame and state
				// handlers are detached first. Each subscription on the new transport is removed
				// before it is added, so assigning the same kind of transport repeatedly cannot
				// double-subscribe. The new transport also receives the current direction, later
				// direction changes, and the stream's MID.
				if (_RtpTransport != value)
				{
					if (_RtpTransport != null)
					{
						_RtpTransport.OnSendControlFrames -= OnProcessControlFrames;
						_RtpTransport.OnStateChange -= ProcessRtpTransportStateChange;
					}
					_RtpTransport = value;
					if (_RtpTransport != null)
					{
						SetRtpTransportDirection();
						OnDirectionChange -= SetRtpTransportDirection;
						OnDirectionChange += SetRtpTransportDirection;
						_RtpTransport.OnSendControlFrames -= OnProcessControlFrames;
						_RtpTransport.OnSendControlFrames += OnProcessControlFrames;
						_RtpTransport.OnStateChange -= ProcessRtpTransportStateChange;
						_RtpTransport.OnStateChange += ProcessRtpTransportStateChange;
						_RtpTransport.Mid = MediaStreamIdentification;
					}
				}
			}
		}
		private Rtp.Transport<TFrame, TBuffer, TBufferCollection, TFormat, TFormatCollection> _RtpTransport;

		/// <summary>
		/// Processes any needed state change in the RTP transport.
		/// </summary>
		private void ProcessRtpTransportStateChange(IMediaTransport transport)
		{
			// Once the transport reports Started, listeners are told the disabled state may have
			// changed, and the send format is chosen again from the current direction and the
			// negotiated formats.
			if (transport.State == MediaTransportState.Started)
			{
				RaiseDisabledChange();

				SetInputFormat();
			}
		}

		/// <summary>
		/// Sets the RTP transport direction.
		/// </summary>
		private void SetRtpTransportDirection()
		{
			if (_RtpTransport != null)
			{
				_RtpTransport.Direction = this.Direction;
			}
		}

		// Picks the send format by direction. SendOnly and SendReceive send the preferred
		// negotiated format; ReceiveOnly and every other direction send nothing, so the format is
		// null.
		private void SetInputFormat()
		{
			if (this.Direction == StreamDirection.ReceiveOnly)
			{
				this.InputFormat = default(TFormat);
			}
			else if (this.Direction == StreamDirection.SendOnly)
			{
                this.InputFormat = PreferredFormat;
            }
			else if (this.Direction == StreamDirection.SendReceive)
			{
                this.InputFormat = this.PreferredFormat;
			}
			else
			{
                this.InputFormat = default(TFormat); //for inactive streams
            }
		}

        // Returns the first negotiated format that is not injected, in NegotiatedFormats order, so
        // an injected format is never preferred. Returns null when nothing has been negotiated or
        // when every negotiated format is injected.
        internal TFormat PreferredFormat
        {
            get
            {
                foreach (var format in this.RtpParameters.NegotiatedFormats)
                {
                    if (!format.IsInjected)
                    {
                        return format;
                    }
                }
                return default(TFormat);
            }
        }

		internal Rtp.Parameters<TFormat, TFormatCollection> RtpParameters { get; private set; }
		/// <summary>
		/// Gets whether or not this stream is multiplexed.
		/// </summary>
		public bool Multiplexed
		{
			get
			{
				// Multiplexed means RTP and RTCP share one transport, which is true whenever no
				// separate RTCP core transport exists.
				return CoreTransportRtcp == null;
			}
		}
		/// <summary>
		/// Gets whether or not multiplexing is supported. Only valid after remote SDP is received.
		/// </summary>
        public bool MultiplexingSupported { get; internal set; }

        /// <summary>
        /// The format of the last negotiated input.
        /// </summary>
        public TFormat InputFormat { get; private set; }
        /// <summary>
        /// Gets the currently available input formats (objects of type
        /// <see cref="FM.IceLink.AudioFormat">AudioFormat</see>,
        /// <see cref="FM.IceLink.TextFormat">TextFormat</see>, or
        /// <see cref="FM.IceLink.VideoFormat">VideoFormat</see>, depending
        /// on the stream type) for sending.
        /// </summary>
        public TFormat[] InputFormats
        {
            get
            {
                // The array is built from the list while the lock is held, so it cannot observe a
                // half-applied enable, disable or negotiation update.
                lock (_InputFormatsLock)
                {
                    return FormatArrayFromList(_InputFormats);
                }
            }
        }
        /// <summary>
        /// Gets the currently disabled input formats (objects of type
        /// <see cref="FM.IceLink.AudioFormat">AudioFormat</see>,
        /// <see cref="FM.IceLink.TextFormat">TextFormat</see>, or
        /// <see cref="FM.IceLink.VideoFormat">VideoFormat</see>, depending
        /// on the stream type) for sending.
        /// </summary>
        public TFormat[] DisabledInputFormats
        {
            get
            {
                lock (_InputFormatsLock)
                {
                    return FormatArrayFromList(_DisabledInputFormats);
                }
            }
        }
        /// <summary>
        /// Changes the input format within the currently negotiated input
        /// formats. Use null to end (stop) transmission. The returned future
        /// will resolve when the input format has been changed, or reject if
        /// there is an error.
        /// </summary>
        public Future<object> ChangeInputFormat(TFormat inputFormat)
        {
            // The change is handed to ManagedThread.Dispatch. The promise resolves once
            // DoChangeInputFormat completes, or rejects with the exception it throws, for example
            // for a format that is neither null nor in the enabled list.
            var future = new Promise<object>();
            DoChangeInputFormat(inputFormat, future);
            return future;
        }
        /// <summary>
        /// Disables the input format. The return future will resolve when the
        /// input format has been disabled, or reject if there is an error.
        /// </summary>
        /// <param name="inputFormat">The input format to disable.</param>
        /// <returns>A future.</returns>
        public Future<object> DisableInputFormat(TFormat inputFormat)
        {
            var future = new Promise<object>();
            DoDisableInputFormat(inputFormat, future);
            return future;
        }
        /// <summary>
        /// Enables the input format. The return future will resolve when the
        /// input format has been enabled, or reject if there is an error.
        /// </summary>
        /// <param name="inputFormat">The input format to enable.</param>
        /// <returns>A future.</returns>
        public Future<object> EnableInputFormat(TFormat inputFormat)
        {
            var future = new Promise<object>();
            DoEnableInputFormat(inputFormat, future);
            return future;
        }
        // Wraps the synchronous change so any exception becomes a promise rejection instead of
        // escaping the dispatched callback. The disable and enable wrappers below follow the same
        // pattern.
        private void DoChangeInputFormat(TFormat inputFormat, Promise<object> promise)
        {
            ManagedThread.Dispatch(() =>
                {
                    try
                    {
                        DoChangeInputFormat(inputFormat);
                        promise.Resolve(null);
                    }
                    catch(Exception ex)
                    {
                        promise.Reject(ex);
                    }
                }
            );
        }
        private void DoDisableInputFormat(TFormat inputFormat, Promise<object> promise)
        {
            ManagedThread.Dispatch(() =>
                {
                    try
                    {
                        DoDisableInputFormat(inputFormat);
                        promise.Resolve(null);
                    }
                    catch (Exception ex)
                    {
                        promise.Reject(ex);
                    }
                }
            );
        }
        private void DoEnableInputFormat(TFormat inputFormat, Promise<object> promise)
        {
            ManagedThread.Dispatch(() =>
                {
                    try
                    {
                        DoEnableInputFormat(inputFormat);
                        promise.Resolve(null);
                    }
                    catch (Exception ex)
                    {
                        promise.Reject(ex);
                    }
                }
            );
        }
        // Runs under the format lock. An unchanged format returns at once. For null or an enabled
        // format, InputFormat is first cleared, then the method polls every millisecond until
        // ProcessFrameSync has cleared ProcessingFrame, and only then installs the new format. The
        // wait happens while the lock is held, so InputFormats readers block for that time. A
        // disabled or unknown format throws.
        private void DoChangeInputFormat(TFormat inputFormat)
        {
            lock (_InputFormatsLock)
            {
                if (this.InputFormat == inputFormat)
                {
                    return;
                }
                else if (inputFormat == null || _InputFormats.Contains(inputFormat))
                {
                    this.InputFormat = default(TFormat);
                    while (ProcessingFrame)
                    {
                        ManagedThread.Sleep(1);
                    }
                    this.InputFormat = inputFormat;
                }
                else
                {
                    throw new Exception("Unrecognized input format.");
                }
            }
        }
        // ProcessFrameSync sets this for the span of one send and clears it in its finally block.
        // It is volatile so the polling loop in DoChangeInputFormat sees updates written by the
        // sending thread.
        private volatile bool ProcessingFrame;
        // Moves an enabled format to the disabled list, then switches to the first remaining
        // enabled format, or to null if none remain. Example: with enabled [A, B, C] while sending
        // C, disabling A leaves [B, C] and switches sending to B, not C. The nested call re-enters
        // the same lock, which Monitor allows on the owning thread.
        private void DoDisableInputFormat(TFormat inputFormat)
        {
            lock (_InputFormatsLock)
            {
                if (_DisabledInputFormats.Contains(inputFormat))
                {
                    return;
                }
                else if (_InputFormats.Contains(inputFormat))
                {
                    _InputFormats.Remove(inputFormat);
                    _DisabledInputFormats.Add(inputFormat);
                    this.DoChangeInputFormat((_InputFormats.Count <= 0) ? default(TFormat) : _InputFormats[0]);
                }
                else
                {
                    throw new Exception("Unrecognized input format.");
                }
            }
        }
        // Moves a disabled format back to the end of the enabled list without touching the current
        // InputFormat. Enabling an already enabled format does nothing, and a format in neither
        // list throws.
        private void DoEnableInputFormat(TFormat inputFormat)
        {
            lock (_InputFormatsLock)
            {
                if (_InputFormats.Contains(inputFormat))
                {
                    return;
                }
                else if (_DisabledInputFormats.Contains(inputFormat))
                {
                    _DisabledInputFormats.Remove(inputFormat);
                    _InputFormats.Add(inputFormat);
                }
                else
                {
                    throw new Exception("Unrecognized input format.");
                }
            }
        }

		/// <summary>
		/// The stream's output format (object of type
		/// <see cref="FM.IceLink.AudioFormat">AudioFormat</see>,
		/// <see cref="FM.IceLink.TextFormat">TextFormat</see>, or
		/// <see cref="FM.IceLink.VideoFormat">VideoFormat</see>, depending
		/// on the stream type).
		/// </summary>
		public TFormat OutputFormat { get; protected set; }

		// Every rtpmap attribute seen across the session's media descriptions, keyed both by
		// payload-type text and by attribute description. They let RegisterPayloadTypes reuse the
		// number of an identical format and skip numbers that are bound to a different one.
		private Dictionary<string, Sdp.Rtp.MapAttribute> _FormatsRegisteredByOtherStreamsByDescription = new Dictionary<string, Sdp.Rtp.MapAttribute>();
		private Dictionary<string, Sdp.Rtp.MapAttribute> _FormatsRegisteredByOtherStreamsByPT = new Dictionary<string, Sdp.Rtp.MapAttribute>();
		// Builds and parses this stream's media description and holds negotiated results, such as
		// remote IDs, remote directions and remote feedback support. Many properties below read
		// these results directly.
		private MediaStreamMediaDescriptionManager<TFormat> _MediaStreamMediaDescriptionManager = new MediaStreamMediaDescriptionManager<TFormat>();

		//
		// Bandwidth / RED-FEC / NACK
		//

		private RedFecPolicy _RedFecPolicy = RedFecPolicy.Negotiated;
		/// <summary>
		/// Gets or sets the RED/FEC policy.
		/// </summary>
		public RedFecPolicy RedFecPolicy
		{
			get { return _RedFecPolicy; }
			set
			{
				// Only the upgrade from Disabled is blocked once the first description has been
				// created, and it is logged and ignored rather than thrown. Downgrades, and
				// changes between enabled values, are always stored.
				if (_RedFecPolicy == RedFecPolicy.Disabled && value != RedFecPolicy.Disabled && _StartedOriginalNegotiation)
				{
					Log.Error("Cannot set RED/FEC policy to Negotiated after the original session description negotiation has commenced.");
					return;
				}
				_RedFecPolicy = value;
			}
		}
		private RedFecConfig _RedFecConfig;
        /// <summary>
        /// Do not use. Use <see cref="FM.IceLink.MediaStream.LocalBandwidth">LocalBandwidth</see> and <see cref="FM.IceLink.MediaStream.RedFecPolicy">RedFecPolicy</see> instead.
        /// </summary>
        public RedFecConfig RedFecConfig
		{
			get
			{
				// Built on first read and cached. Audio streams always get a disabled config. For
				// other streams the policy decides only if no description has been created yet;
				// otherwise the config starts enabled whatever the policy says.
				if (_RedFecConfig == null)
				{
					bool disabled = false;
					if (this.Type == StreamType.Audio)
					{
						disabled = true;
					}
					else if (_StartedOriginalNegotiation == false)
					{
						disabled = (this.RedFecPolicy == RedFecPolicy.Disabled);
					}
					_RedFecConfig = new RedFecConfig()
					{
						Disabled = disabled
					};
				}
				return _RedFecConfig;
			}
            private set { _RedFecConfig = value; }
		}
        /// <summary>
        /// Do not use. Use <see cref="FM.IceLink.MediaStream.LocalBandwidth">LocalBandwidth</see> and <see cref="FM.IceLink.MediaStream.RedFecPolicy">RedFecPolicy</see> instead.
        /// </summary>
		public bool RedFecEnabled
		{
			get
			{
                return !this.RedFecConfig.Disabled;
			}
			private set
			{
                // Turning RED/FEC on for audio throws, while turning it off for audio is accepted
                // and simply disables the config.
                if (this.Type == StreamType.Audio)
				{
					if (value)
					{
                        throw new Exception("RED FEC is not supported for Audio streams.");
					}
				}
                this.RedFecConfig.Disabled = !value;
			}
		}

		/// <summary>
		/// Gets or sets the NACK policy.
		/// </summary>
		public NackPolicy NackPolicy
		{
			get { return _NackPolicy; }
			set
			{
				// Only two transitions change anything. Disabled to Negotiated is allowed before
				// the first description and logged as an error afterwards. Negotiated to Disabled
				// is always allowed and also turns off NACK buffering. Assigning the current value
				// or any other enum value is ignored.
				if (_NackPolicy == NackPolicy.Disabled && value == NackPolicy.Negotiated)
				{
					if (!_StartedOriginalNegotiation)
					{
						_NackPolicy = NackPolicy.Negotiated;
					}
					else
					{
						Log.Error("Cannot set NACK policy to Negotiated after the original session description negotiation occurred.");
					}
				}
				else if (_NackPolicy == NackPolicy.Negotiated && value == NackPolicy.Disabled)
				{
					_NackPolicy = NackPolicy.Disabled;
					NackEnabled = false;
				}
			}
		}
		/// <summary>
		/// Gets or sets the NACK PLI policy.
		/// </summary>
		public NackPliPolicy NackPliPolicy
		{
			get { return _NackPliPolicy; }
			set
			{
				// Follows the same two-transition rule as NackPolicy but has no config to update.
				// The negotiated outcome is read from the description manager through
				// NackPliEnabled.
				if (_NackPliPolicy == NackPliPolicy.Disabled && value == NackPliPolicy.Negotiated)
				{
					if (!_StartedOriginalNegotiation)
					{
						_NackPliPolicy = NackPliPolicy.Negotiated;
					}
					else
					{
						Log.Error("Cannot set NACK PLI policy to Negotiated after the original session description negotiation occurred.");
					}
				}
				else if (_NackPliPolicy == NackPliPolicy.Negotiated && value == NackPliPolicy.Disabled)
				{
					_NackPliPolicy = NackPliPolicy.Disabled;
				}
			}
		}
		/// <summary>
		/// Gets or sets the CCM FIR policy.
		/// </summary>
		public CcmFirPolicy CcmFirPolicy
		{
			get { return _CcmFirPolicy; }
			set
			{
				// Same two-transition rule as NackPolicy. FilterOutboundControlFrames consults
				// this value only to pick its log message when an FIR frame is dropped.
				if (_CcmFirPolicy == CcmFirPolicy.Disabled && value == CcmFirPolicy.Negotiated)
				{
					if (!_StartedOriginalNegotiation)
					{
						_CcmFirPolicy = CcmFirPolicy.Negotiated;
					}
					else
					{
						Log.Error("Cannot set CCM FIR policy to Negotiated after the original session description negotiation occurred.");
					}
				}
				else if (_CcmFirPolicy == CcmFirPolicy.Negotiated && value == CcmFirPolicy.Disabled)
				{
                    _CcmFirPolicy = CcmFirPolicy.Disabled;
				}
			}
		}
		/// <summary>
		/// Gets or sets the CCM LRR policy.
		/// </summary>
		public CcmLrrPolicy CcmLrrPolicy
		{
			get { return _CcmLrrPolicy; }
			set
			{
				// Same two-transition rule. When the remote lacks LRR support, outbound LRR frames
				// are translated to FIR or PLI before any of them is dropped.
				if (_CcmLrrPolicy == CcmLrrPolicy.Disabled && value == CcmLrrPolicy.Negotiated)
				{
					if (!_StartedOriginalNegotiation)
					{
						_CcmLrrPolicy = CcmLrrPolicy.Negotiated;
					}
					else
					{
						Log.Error("Cannot set CCM LRR policy to Negotiated after the original session description negotiation occurred.");
					}
				}
				else if (_CcmLrrPolicy == CcmLrrPolicy.Negotiated && value == CcmLrrPolicy.Disabled)
				{
                    _CcmLrrPolicy = CcmLrrPolicy.Disabled;
				}
			}
		}
		// All four feedback policies start as Negotiated, while REMB starts as Disabled.
		private NackPolicy _NackPolicy = NackPolicy.Negotiated;
		private NackPliPolicy _NackPliPolicy = NackPliPolicy.Negotiated;
		private CcmFirPolicy _CcmFirPolicy = CcmFirPolicy.Negotiated;
		private CcmLrrPolicy _CcmLrrPolicy = CcmLrrPolicy.Negotiated;

		private NackConfig _NackConfig;
        /// <summary>
        /// Do not use. Use <see cref="FM.IceLink.MediaStream.NackPolicy">NackPolicy</see> and <see cref="FM.IceLink.MediaStream.LocalBandwidth">LocalBandwidth</see> instead.
        /// </summary>
		public NackConfig NackConfig
		{
			get
			{
				// Built on first read and cached. Audio always disables NACK buffering; for other
				// types the policy decides only before the first description. A config built
				// disabled also has its send and receive buffer lengths set to zero.
				if (_NackConfig == null)
				{
					bool disableBuffering = false;
					if (this.Type == StreamType.Audio)
					{
						disableBuffering = true;
					}
					else if (_StartedOriginalNegotiation == false)
					{
						disableBuffering = (this.NackPolicy == NackPolicy.Disabled);
					}
					_NackConfig = new NackConfig()
					{
						DisableBuffering = disableBuffering
					};
					if (disableBuffering)
					{
						_NackConfig.ReceiveBufferLength = 0;
						_NackConfig.SendBufferLength = 0;
					}
				}
				return _NackConfig;
			}
            private set { _NackConfig = value; }
		}
        /// <summary>
        /// Do not use. Use <see cref="FM.IceLink.MediaStream.NackPolicy">NackPolicy</see> and <see cref="FM.IceLink.MediaStream.LocalBandwidth">LocalBandwidth</see> instead.
        /// </summary>
		public bool NackEnabled
		{
			get { return !this.NackConfig.DisableBuffering; }
			// Writes only the DisableBuffering flag and leaves the buffer lengths as they are.
			// ExtractPropertiesFromManager sets it after every negotiation step.
			private set { this.NackConfig.DisableBuffering = !value; }
		}

		/// <summary>
		/// Gets whether or not NACK PLI is enabled.
		/// </summary>
		public bool NackPliEnabled
		{
			get { return _MediaStreamMediaDescriptionManager.NackPliEnabled; }
		}
		/// <summary>
		/// Gets whether or not CCM FIR is enabled.
		/// </summary>
		public bool CcmFirEnabled
		{
			get { return _MediaStreamMediaDescriptionManager.CcmFirEnabled; }
		}
		/// <summary>
		/// Gets whether or not CCM LRR is enabled.
		/// </summary>
		public bool CcmLrrEnabled
		{
			get { return _MediaStreamMediaDescriptionManager.CcmLrrEnabled; }
		}

		private RembPolicy _RembPolicy = RembPolicy.Disabled; //avoid adding REMB fmtp attributes by default
        /// <summary>
        /// Gets the REMB policy.
        /// </summary>
        public RembPolicy RembPolicy
		{
			get { return _RembPolicy; }
            internal set
            {
                // Same rule as RedFecPolicy: an upgrade from Disabled after the first description
                // is logged and ignored.
                if (_RembPolicy == RembPolicy.Disabled && value != RembPolicy.Disabled && _StartedOriginalNegotiation)
                {
                    Log.Error("Cannot set Remb policy to Negotiated after the original session description negotiation has commenced.");
                    return;
                }
                _RembPolicy = value;
            }
		}
        /// <summary>
		/// Gets whether or not REMB is enabled.
		/// </summary>
		public bool RembEnabled
		{
			get { return _MediaStreamMediaDescriptionManager.RembEnabled; }
		}

        // The next dynamic payload type to hand out and the highest one allowed, giving the
        // dynamic RTP range 96 to 127. The counter only grows: RegisterPayloadTypes and the
        // RED/ULPFEC allocation advance it, and nothing here resets it.
        private int _RtpPayloadTypeDynamicOffset = 96;
		private int _RtpPayloadTypeMaxOffset = 127;

        //rtp stream ids
        private volatile bool SendRtpStreamIds = true;
        // RTP stream IDs are attached only during a window of this many milliseconds, starting at
        // the first sent frame. Once the window has passed, SendRtpStreamIds is set false for
        // good. A duration of -1 would attach the IDs to every frame. The start timestamp stays -1
        // until the first frame is sent.
        private int RtpStreamIdSendDuration = 15000;
        private long RtpStreamIdSendStartTimestamp = -1;

        //mids
        private volatile bool SendMids = true;
        // The same time-window scheme as for RTP stream IDs, applied to the MID on outgoing
        // frames.
        private int MidSendDuration = 15000;
        private long MidSendStartTimestamp = -1;

		/// <summary>
		/// Gets the jitter configuration.
		/// </summary>
		public JitterConfig JitterConfig { get; private set; }

        /// <summary>
		/// Gets or sets support for a legacy receiver.
		/// </summary>
		public bool LegacyReceiver { get; set; }

        /// <summary>
        /// Disables the sending of RTCP SR and RR (carried inside frame objects) in favor of the application sending these
        /// reports at their discretion. Applications using this feature are *required* to send reports (containing
        /// meaningful data) at least as frequently as if this feature was not disabled. See RFC 4585 Section 4.4 for more information.
        /// </summary>
        public bool DisableAutomaticReports { get; set; }

        /// <summary>
        /// Gets the sum of the maximum input bitrates of the outputs.
        /// </summary>
        public long OutputMaxInputBitrate
        {
            get { return GetBitrateSum(this.OutputMaxInputEncodings); }
        }

        /// <summary>
        /// Gets the sum of the minimum input bitrates of the outputs.
        /// </summary>
        public long OutputMinInputBitrate
        {
            get { return GetBitrateSum(this.OutputMinInputEncodings); }
        }

        /// <summary>
        /// Gets the sum of the maximum output bitrates of the inputs.
        /// </summary>
        public long InputMaxOutputBitrate
        {
            get { return GetBitrateSum(this.InputMaxOutputEncodings); }
        }

        /// <summary>
        /// Gets the sum of the minimum output bitrates of the inputs.
        /// </summary>
        public long InputMinOutputBitrate
        {
            get { return GetBitrateSum(this.InputMinOutputEncodings); }
        }

        /// <summary>
        /// Gets the sum of the target output bitrates of the inputs.
        /// </summary>
        public long InputTargetOutputBitrate
        {
            get { return GetBitrateSum(this.InputTargetOutputEncodings); }
        }

        // Returns -1, meaning unknown, for null or empty input, or as soon as any encoding has
        // bitrate -1; otherwise returns the sum. Example: encodings of 300 and 500 give 800, while
        // 300 and -1 give -1.
        private long GetBitrateSum(EncodingInfo[] encodings)
        {
            if (encodings == null || encodings.Length == 0)
            {
                return -1;
            }
            var sum = 0;
            foreach (var encoding in encodings)
            {
                var bitrate = encoding.Bitrate;
                if (bitrate == -1)
                {
                    return -1;
                }
                sum += bitrate;
            }
            return sum;
        }

        // The last known all-inputs-disabled state per local SSRC, so MonitorInputEncoding raises
        // enable and disable events only on real transitions. It is guarded by
        // _EncodingDisabledLock because the handlers run on whatever thread changes an input.
        private Dictionary<long, bool> _EncodingDisabled = new Dictionary<long, bool>();
        private object _EncodingDisabledLock = new object();
        // Set once the first sendable frame has wired up encoding monitoring. ProcessFrameSync
        // does not wire up inputs or SSRCs that appear afterwards.
        private bool _MonitoringInputEncodings;
        // Set once by Synchronize. They decide whether received frames are marked synchronized,
        // and whether this stream creates the SynchronizeContext.
        private bool _SynchronizationInitialized;
        private bool _Synchronize;
		private bool _SynchronizeMaster;

        // The types are crossed. Outputs are downstream consumers, so their collection holds
        // TIInput elements; inputs are upstream producers, held as TIOutput.
        private TIInputCollection _Outputs;
        private TIOutputCollection _Inputs;

        private object _RemoteSynchronizationSourceLock = new object();
        private LocalMedia _LocalMedia;
        private HeaderExtensionRegistry _RtpHeaderExtensionRegistry;

		// Each buffer is normalized to landscape before areas are compared, so the portrait and
		// landscape versions of one resolution count once. Example: a 720x1280 buffer is stored as
		// 1280x720 (area 921600), replacing an earlier 640x480 (area 307200). Buffers with a zero
		// or negative side are skipped, and errors are logged, never thrown.
		private void UpdateMaxVideoSize(VideoFrame frame, bool isSend)
		{
			try
			{
				foreach (var buffer in frame.Buffers)
				{
					if (buffer != null && buffer.Width > 0 && buffer.Height > 0)
					{
						var width = buffer.Width;
						var height = buffer.Height;
						if (width < height)
						{
							var tempHeight = width;
							width = height;
							height = tempHeight;
						}
						if (isSend)
						{
							var curMaxSendVideoSize = _MaxSendVideoSize;
							if ((curMaxSendVideoSize.Width * curMaxSendVideoSize.Height) < (width * height))
							{
								_MaxSendVideoSize = new Size(width, height);
							}
						}
						else
						{
							var curMaxReceiveVideoSize = _MaxReceiveVideoSize;
							if ((curMaxReceiveVideoSize.Width * curMaxReceiveVideoSize.Height) < (width * height))
							{
								_MaxReceiveVideoSize = new Size(width, height);
							}
						}
					}
				}
			}
			catch (Exception ex)
			{
                _log.Error("Failed to update max video size.", ex);
			}
		}

		/// <summary>
		/// Populates the provided <see cref="FM.IceLink.MediaStreamInfo">MediaStreamInfo</see> instance.
		/// </summary>
		protected override void PopulateInfo(MediaStreamInfo info)
		{
			// Send formats and encodings come from the inputs; receive formats and encodings come
			// from the outputs. Formats are deduplicated by equivalence. Encodings are skipped for
			// injected formats, deduplicated and then merged. Each send encoding is stamped with
			// the RTP stream ID of its input's SSRC before it is compared.
			var inputs = this.Inputs;
			if (inputs.Length != 0)
			{
				var sendFormats = new List<FormatInfo>();
				var sendEncodings = new List<EncodingInfo>();
				foreach (var input in inputs)
				{
					var format = input.OutputFormat;
					if (format != null)
					{
						var sendFormat = format.Info;
						if (!EquivalentFormatExists(sendFormat, sendFormats))
						{
							sendFormats.Add(sendFormat);
						}
					}
					if (format == null || !format.IsInjected)
					{
						var sendEncoding = input.TargetOutputEncoding;
						if (sendEncoding != null)
						{
                            sendEncoding.RtpStreamId = this.GetLocalRtpStreamId(input.OutputSynchronizationSource);
							if (!EquivalentEncodingExists(sendEncoding, sendEncodings))
							{
								sendEncodings.Add(sendEncoding);
							}
						}
					}
				}
				info.SendFormats = sendFormats.ToArray();
                info.SendEncodings = EncodingInfo.Merge(sendEncodings.ToArray());
			}
			var outputs = this.Outputs;
			if (outputs.Length != 0)
			{
				var receiveFormats = new List<FormatInfo>();
				var receiveEncodings = new List<EncodingInfo>();
				foreach (var output in outputs)
				{
					var format = output.InputFormat;
					if (format != null)
					{
						var receiveFormat = format.Info;
						if (!EquivalentFormatExists(receiveFormat, receiveFormats))
						{
							receiveFormats.Add(receiveFormat);
						}
					}
					if (format == null || !format.IsInjected)
					{
						var receiveEncoding = output.MaxInputEncoding;
						if (receiveEncoding != null)
						{
							if (!EquivalentEncodingExists(receiveEncoding, receiveEncodings))
							{
								receiveEncodings.Add(receiveEncoding);
							}
						}
					}
				}
				info.ReceiveFormats = receiveFormats.ToArray();
                info.ReceiveEncodings = EncodingInfo.Merge(receiveEncodings.ToArray());
			}
			var sendSize = _MaxSendVideoSize;
			var receiveSize = _MaxReceiveVideoSize;
			// Reports whichever of the largest send and receive sizes has the greater area; on a
			// tie the receive size wins.
			var inputSize = ((sendSize.Width * sendSize.Height) > (receiveSize.Width * receiveSize.Height)) ? sendSize : receiveSize;
			info.MaxFrameWidth = inputSize.Width;
			info.MaxFrameHeight = inputSize.Height;
			this.LocalBandwidth = this.LocalBandwidth;
			this.RemoteBandwidth = this.RemoteBandwidth;
		}

		/// <summary>
		/// Creates a media stream of the given type.
		/// </summary>
		public MediaStream(StreamType type, JitterConfig jitterConfig)
			: base(type)
		{
			// Construction order matters. The Sdes policies are set before SimulcastMode, whose
			// setter writes them again. The abstract factories are called here, so derived
			// overrides run before the derived constructor body and cannot rely on state it sets
			// up.
			_ProcessPolicy = ProcessFramePolicy.Synchronous;
			this.MultiplexingSupported = true; //optimistically support multiplexing
            this.SdesRtpStreamIdPolicy = MediaHeaderExtensionPolicy.Disabled;
            this.SdesRepairedRtpStreamIdPolicy = MediaHeaderExtensionPolicy.Disabled;
            this.SimulcastMode = SimulcastMode.Disabled;
            this.SdesMidPolicy = MediaHeaderExtensionPolicy.Disabled;
			this.JitterConfig = jitterConfig;
            this.RtpParameters = new Rtp.Parameters<TFormat, TFormatCollection>(CreateMediaFormatCollection());
            this.RtpParameters.RedFormat = CreateRedFormat();
            this.RtpParameters.UlpFecFormat = CreateUlpFecFormat();
			// The stream itself, cast through object to the opposite element types, is handed to
			// each collection factory.
			_Outputs = CreateInputCollection((TIOutput)(object)this);
			_Inputs = CreateOutputCollection((TIInput)(object)this);
			_LocalFormatRegistry = CreateMediaFormatCollection();
			_RemoteFormatRegistry = CreateMediaFormatCollection();
			// Output synchronization starts off, while input synchronization keeps its default of
			// false.
			this.OutputSynchronizationDisabled = true;
		}

		internal override void Close()
		{
			base.Close();
			// Clearing the transport through the property detaches this stream's handlers from it.
			this.RtpTransport = null;
		}

		/// <summary>
		/// Gets whether or not injection is allowed.
		/// </summary>
		protected bool InjectionAllowed { get; private set; }

		/// <summary>
		/// Processes the specified frame.
		/// </summary>
		public virtual bool ProcessFrame(TFrame frame)
		{
			// Synchronous mode returns whether the frame was sent. Asynchronous mode keeps every
			// buffer so it outlives the caller, queues the frame and returns true even though
			// sending happens later; the queue callback frees the buffers. Any other policy drops
			// the frame and returns false.
			if (this.ProcessFramePolicy == ProcessFramePolicy.Synchronous)
			{
				return ProcessFrameSync(frame);
			}
			else if (this.ProcessFramePolicy == ProcessFramePolicy.Asynchronous)
			{
				foreach (var buffer in frame.Buffers)
				{
					buffer.Keep();
				}
				_DispatchQueue.Enqueue(frame);
				return true;
			}
			return false;
		}

		/// <summary>
		/// Processess update to media stream id
		/// </summary>
		protected internal override void ProcessUpdateToMediaStreamIdentification(string oldValue)
		{
			// Re-registers the RTP listener under the new MID on each of the RTP, RTCP and bundle
			// core transports that exist. The new registration is added before the old one is
			// removed. A null old value means there is nothing to remove.
			base.ProcessUpdateToMediaStreamIdentification(oldValue);

			var rtpTransport = this.RtpTransport;
			if (rtpTransport != null)
			{
				rtpTransport.Mid = this.MediaStreamIdentification;
				var listener = rtpTransport.Listener;
				var coreTransport = this.CoreTransportRtp;
				if (coreTransport != null)
				{
					coreTransport.BundleTransport.AddRtpListener(listener, this.MediaStreamIdentification);
					if (oldValue != null)
					{
						coreTransport.BundleTransport.RemoveRtpListener(oldValue);
					}
				}
				coreTransport = this.CoreTransportRtcp;
				if (coreTransport != null)
				{
					coreTransport.BundleTransport.AddRtpListener(listener, this.MediaStreamIdentification);
					if (oldValue != null)
					{
						coreTransport.BundleTransport.RemoveRtpListener(oldValue);
					}
				}
				coreTransport = this.BundleCoreTransport;
				if (coreTransport != null)
				{
					coreTransport.BundleTransport.AddRtpListener(listener, this.MediaStreamIdentification);
					if (oldValue != null)
					{
						coreTransport.BundleTransport.RemoveRtpListener(oldValue);
					}
				}
			}
		}

		// Records whether all inputs sharing one local SSRC are disabled, and subscribes to each
		// input's disabled change. Events fire only when the combined state flips. Example: with
		// two inputs on one SSRC, disabling one changes nothing, and disabling the second raises
		// local-encoding-disabled. The reported encoding is the first input's target encoding,
		// tagged with its RTP stream ID.
		private void MonitorInputEncoding(TIOutput[] inputs, long inputSynchronizationSource)
		{
			lock (_EncodingDisabledLock)
			{
				_EncodingDisabled[inputSynchronizationSource] = AllInputsDisabled(inputs);
			}
			foreach (var input in inputs)
			{
				input.OnDisabledChange += delegate
					{
						if (!this.IsTerminatingOrTerminated)
						{
							var encodingDisabled = AllInputsDisabled(inputs);
							var raiseEncodingDisabled = false;
							lock (_EncodingDisabledLock)
							{
								if (encodingDisabled != _EncodingDisabled[inputSynchronizationSource])
								{
									_EncodingDisabled[inputSynchronizationSource] = encodingDisabled;
									raiseEncodingDisabled = true;
								}
							}
							if (raiseEncodingDisabled)
							{
								var inputInfo = inputs[0];
								var encoding = inputInfo.TargetOutputEncoding;
								if (encoding == null)
								{
									return;
								}
                                encoding.RtpStreamId = GetLocalRtpStreamId(inputInfo.OutputSynchronizationSource);
								if (encodingDisabled)
								{
									RaiseLocalEncodingDisabled(encoding);
								}
								else
								{
									RaiseLocalEncodingEnabled(encoding);
								}
							}
						}
					};
			}
		}

		// True when every input is disabled. An empty array also yields true.
		private bool AllInputsDisabled(TIOutput[] inputs)
		{
			var allInputsDisabled = true;
			foreach (var input in inputs)
			{
				allInputsDisabled &= input.Disabled;
			}
			return allInputsDisabled;
		}

		private bool ProcessFrameSync(TFrame frame)
		{
			// Frames are only sent in SendOnly or SendReceive. Returning here skips every event,
			// including OnProcessedFrame.
			if (this.Direction != StreamDirection.SendReceive && this.Direction != StreamDirection.SendOnly)
			{
				return false;
			}

			// Encoding monitoring is set up lazily on the first sendable frame, once for each
			// distinct local SSRC among the inputs present at that moment.
			if (_MonitoringInputEncodings == false)
			{
				foreach (var inputSynchronizationSource in this.InputSynchronizationSources)
				{
                    MonitorInputEncoding(GetInputs(this.Inputs, inputSynchronizationSource), inputSynchronizationSource);
				}
				_MonitoringInputEncodings = true;
			}

			UpdatePaused();

			// Unlike the later events, exceptions from OnProcessFrame are not caught. They abort
			// processing before ProcessingFrame is set.
			if (this.OnProcessFrame != null)
			{
				this.OnProcessFrame(frame);
			}

			if (this.Type == StreamType.Video)
			{
				var videoFrame = frame as VideoFrame;
				if (videoFrame != null)
				{
					UpdateMaxVideoSize(videoFrame, true);
				}
			}

			try
			{
				// While this flag is true, DoChangeInputFormat waits before installing a new
				// format.
				ProcessingFrame = true;
				var transport = _RtpTransport;
				if (transport != null && transport.State == MediaTransportState.Started)
				{
					// A buffer-less clone receives only the last packetized buffer, found by
					// scanning from the end of the buffer list. Earlier buffers, raw or
					// packetized, are not sent. A frame with no packetized buffer is logged and
					// rejected.
					var rtpFrame = frame.Clone();
					rtpFrame.Timestamp = frame.Timestamp;
					rtpFrame.RemoveBuffers();
					for (var i = frame.Buffers.Length - 1; i >= 0; i--)
					{
						var buffer = frame.Buffers[i];
						if (buffer.Format.IsPacketized)
						{
							rtpFrame.AddBuffer(buffer);
							break;
						}
					}
					if (rtpFrame.Buffers.Length == 0)
					{
						_log.Error("No packetized formats in frame for stream to send.");
						return false;
					}
                    
                    // Example with the default of 15000 ms: the first frame records the start
                    // time, and frames up to 15000 ms later carry the ID. The first frame after
                    // that switches tagging off permanently and carries no ID. Having no ID for
                    // the frame's SSRC also switches tagging off for good.
                    if (SendRtpStreamIds)
                    {
                        var localRtpStreamId = GetLocalRtpStreamId(rtpFrame.SynchronizationSource);
                        if (localRtpStreamId == null)
                        {
                            SendRtpStreamIds = false;
                        }
                        else
                        {
                            if (RtpStreamIdSendDuration == -1)
                            {
                                rtpFrame.RtpStreamId = localRtpStreamId;
                            }
                            else
                            {
                                var now = ManagedStopwatch.GetTimestamp();
                                if (RtpStreamIdSendStartTimestamp == -1)
                                {
                                    RtpStreamIdSendStartTimestamp = now;
                                }
                                if (((now - RtpStreamIdSendStartTimestamp) / Constants.TicksPerMillisecond) > RtpStreamIdSendDuration)
                                {
                                    SendRtpStreamIds = false;
                                }
                                else
                                {
                                    rtpFrame.RtpStreamId = localRtpStreamId;
                                }
                            }
                        }
                    }

                    // Clears any RTP stream ID the clone still holds once tagging is off.
                    if (!SendRtpStreamIds)
                    {
                        rtpFrame.RtpStreamId = null;
                    }

                    // MID tagging uses the same time window. It also stops for good when there is
                    // no MID, or when the negotiated MID extension direction does not include
                    // sending.
                    if (SendMids)
                    {
                        var localMid = this.MediaStreamIdentification;
                        if (localMid == null)
                        {
                            SendMids = false;
                        }
                        else if (this.SdesMidDirection == StreamDirection.SendReceive || 
                                 this.SdesMidDirection == StreamDirection.SendOnly)
                        {
                            if (MidSendDuration == -1)
                            {
                                rtpFrame.Mid = localMid;
                            }
                            else
                            {
                                var now = ManagedStopwatch.GetTimestamp();
                                if (MidSendStartTimestamp == -1)
                                {
                                    MidSendStartTimestamp = now;
                                }
                                if (((now - MidSendStartTimestamp) / Constants.TicksPerMillisecond) > MidSendDuration)
                                {
                                    SendMids = false;
                                }
                                else
                                {
                                    rtpFrame.Mid = localMid;
                                }
                            }
                        }
                        else
                        {
                            SendMids = false;
                        }
                    }
                    if (!SendMids)
                    {
                        rtpFrame.Mid = null;
                    }

					// OnSendFrame sees the trimmed clone that is about to go out. Its exceptions
					// are logged so they cannot stop the send.
					if (this.OnSendFrame != null)
					{
						try
						{
							this.OnSendFrame(rtpFrame);
						}
						catch (Exception ex)
						{
							_log.Error("Exception occurred while raising sent frame to the application code for media stream " + this.Id + ".", ex);
						}
					}
					transport.SendFrame(rtpFrame);
				    // The first successful send marks injection as allowed, and nothing here
				    // resets it.
				    this.InjectionAllowed = true;
					return true;
				}
				return false;
			}
			finally
			{
				// Runs for every frame that got past the direction check, whether it was sent,
				// rejected or threw. ProcessingFrame is always cleared last.
				if (this.OnProcessedFrame != null)
				{
					try
					{
						this.OnProcessedFrame(frame);
					}
					catch (Exception ex)
					{
						_log.Error("Exception occurred while raising processed frame to the application code for media stream " + this.Id + ".", ex);
					}
				}
				ProcessingFrame = false;
			}
		}

		// Inbound frames are delivered only in ReceiveOnly or SendReceive. Exceptions from
		// OnReceiveFrame are logged and do not stop RaiseFrame.
		internal virtual void ReceiveFrame(TFrame frame)
		{
			if (this.Direction == StreamDirection.SendReceive || this.Direction == StreamDirection.ReceiveOnly)
			{
				if (this.OnReceiveFrame != null)
				{
					try
					{
						this.OnReceiveFrame(frame);
					}
					catch (Exception ex)
					{
						_log.Error("Exception occurred while raising received frame to the application code for media stream " + this.Id + ".", ex);
					}
				}
				RaiseFrame(frame);
			}
		}

		/// <summary>
		/// Fired when the master synchronize context is ready.
		/// </summary>
		public event Action1<SynchronizeContext> OnMasterSynchronizeContextReady;
		/// <summary>
		/// Initializes synchronization.
		/// </summary>
		public void Synchronize(bool master)
		{
			// Can be initialized only once per stream; a second call throws whatever the master
			// flag is.
			if (_SynchronizationInitialized)
			{
				throw new Exception("Synchronization has already been initialized.");
			}
			_SynchronizationInitialized = true;
            _Synchronize = true;
			_SynchronizeMaster = master;
            if (_log.IsDebugEnabled)
			{
				_log.Debug(this.Type.ToString() + " stream " + this.Id + " for connection " + ConnectionId + " initialized synchronization.");
			}
		}

		/// <summary>
		/// Gets or sets the synchronization context.
		/// </summary>
		public SynchronizeContext SynchronizeContext { get; set; }

        /// <summary>
        /// Gets all of the synchronizers for the stream.
        /// </summary>
        public ISynchronizer[] Synchronizers
        {
            get { return this.FindSynchronizers(this.Outputs); }
        }

		// Collects synchronizers depth-first. An element that is itself a synchronizer is taken as
		// it is and not searched further. Otherwise audio or video converter elements are searched
		// through their own outputs. A null array yields an empty result.
		private ISynchronizer[] FindSynchronizers(TIInput[] inputs)
		{
			var callback = new List<ISynchronizer>();
			if (inputs != null)
			{
				foreach (var input in inputs)
				{
					var synchronizer = input as ISynchronizer;
					if (synchronizer != null)
					{
						callback.Add(synchronizer);
					}
					else if (this.Type == StreamType.Audio)
					{
						var audioConverter = input as IAudioOutput;
						if (audioConverter != null)
						{
                            callback.AddRange(FindSynchronizers((TIInput[])(object)audioConverter.Outputs));
						}
					}
					else if (this.Type == StreamType.Video)
					{
						var videoConverter = input as IVideoOutput;
						if (videoConverter != null)
						{
                            callback.AddRange(FindSynchronizers((TIInput[])(object)videoConverter.Outputs));
						}
					}
				}
			}
			return callback.ToArray();
		}

		// Send-side lookup: the input must have the same SSRC and an equivalent format. GetOutput
		// below uses the looser IsCompatible test. Both return null when nothing matches.
		private TIOutput GetInput(TIOutput[] inputs, long localSynchronizationSource, TFormat format)
		{
			foreach (var input in inputs)
			{
				if ((input.OutputSynchronizationSource == localSynchronizationSource) && format.IsEquivalent(input.OutputFormat))
				{
					return input;
				}
			}
			return default(TIOutput);
		}

		private TIInput GetOutput(TIInput[] outputs, long remoteSynchronizationSource, TFormat format)
		{
			foreach (var output in outputs)
			{
				if ((output.InputSynchronizationSource == remoteSynchronizationSource) && format.IsCompatible(output.InputFormat))
				{
					return output;
				}
			}
			return default(TIInput);
		}

		// Returns all inputs that share one local SSRC, in input order, so inputs can be grouped
		// per encoding.
		private TIOutput[] GetInputs(TIOutput[] inputs, long localSynchronizationSource)
		{
			var inputList = new List<TIOutput>();
			foreach (var input in inputs)
			{
				if (input.OutputSynchronizationSource == localSynchronizationSource)
				{
					inputList.Add(input);
				}
			}
            return OutputArrayFromList(inputList);
		}

		// Resolves the output for an inbound SSRC in three steps. First, every unbound output
		// (SSRC -1) whose expected RTP stream ID equals the frame's is bound to this SSRC. Next,
		// an output already bound to the SSRC with a compatible format is used. Failing that, the
		// first unbound compatible output is bound under a lock. Example: with outputs expecting
		// IDs h and l, a frame with SSRC 5555 and ID l binds the second output to 5555.
		private TIInput GetOrMapOutput(TIInput[] outputs, long remoteSynchronizationSource, string remoteRtpStreamId, TFormat format)
		{
            if (remoteRtpStreamId != null)
            {
                foreach (var output in outputs)
                {
                    if (output.InputSynchronizationSource == -1 &&
                        output.InputRtpStreamId == remoteRtpStreamId)
                    {
						if (_log.IsInfoEnabled)
						{
							_log.Info("Mapping remote RTP stream ID " + remoteRtpStreamId + " and remote synchronization source " + remoteSynchronizationSource.ToString() + " to " + output.InputFormat.ToString() + ".");
						}
						output.InputSynchronizationSource = remoteSynchronizationSource;
                    }
                }
            }

			var callback = GetOutput(outputs, remoteSynchronizationSource, format);

			if (callback == null)
			{
				lock (_RemoteSynchronizationSourceLock)
				{
					foreach (var output in outputs)
					{
						if ((output.InputSynchronizationSource == -1) && format.IsCompatible(output.InputFormat))
						{
							if (remoteRtpStreamId != null && _log.IsWarnEnabled)
							{
								_log.Warn("Remote RTP stream ID " + remoteRtpStreamId + " and remote synchronization source " + remoteSynchronizationSource.ToString() + " were not previously mapped.");
							}
							if (_log.IsInfoEnabled)
							{
								_log.Info("Mapping remote synchronization source " + remoteSynchronizationSource.ToString() + " to " + output.InputFormat.ToString() + ".");
							}
							output.InputSynchronizationSource = remoteSynchronizationSource;
							callback = output;
							break;
						}
					}
				}
			}
			return callback;
		}

		/// <summary>
		/// Raises the frame.
		/// </summary>
		protected virtual void RaiseFrame(TFrame frame)
		{

			// Only the master creates the SynchronizeContext, from the first frame that has a
			// system timestamp, and announces it once. Any stream that has a context marks
			// timestamped frames as synchronized.
			if (_Synchronize)
			{
				if (this.SynchronizeContext == null && _SynchronizeMaster && frame.SystemTimestamp != -1)
				{
					this.SynchronizeContext = new SynchronizeContext(
						frame.SystemTimestamp
					);
					if (this.OnMasterSynchronizeContextReady != null)
					{
						try
						{
							this.OnMasterSynchronizeContextReady(this.SynchronizeContext);
						}
						catch (Exception ex)
						{
							_log.Error("Exception occurred while raising master synchronize context to the application code for media stream " + this.Id + ".", ex);
						}
					}
				}
				if (this.SynchronizeContext != null && frame.SystemTimestamp != -1)
				{
					frame.Synchronized = true;
				}
			}

			// OnRaiseFrame exceptions are not caught and skip delivery, but the finally block
			// below still runs.
			if (this.OnRaiseFrame != null)
			{
				this.OnRaiseFrame(frame);
			}
			
			try
			{
				var synchronizationSource = frame.SynchronizationSource;
				var outputs = this.Outputs;
				if (outputs.Length != 0)
				{
					// Outputs are matched by the frame's SSRC, its RTP stream ID and the format of
					// its last buffer. Frames with no matching output, or whose output is
					// disabled, are logged and discarded.
					var output = GetOrMapOutput(outputs, synchronizationSource, frame.RtpStreamId, frame.LastBuffer.Format);
					if (output == null)
					{
						_log.Warn("Discarding inbound " + this.Type.ToString().ToLower() + " frame for SSRC " + synchronizationSource.ToString() + ". No outputs available.");
					}
					else
					{
						if (output.Disabled)
						{
							_log.Warn("Discarding inbound " + this.Type.ToString().ToLower() + " frame for SSRC " + synchronizationSource.ToString() + ". Output is disabled.");
						}
						else
						{
							if (!output.ProcessFrame(frame))
							{
								if (_log.IsVerboseEnabled)
								{
									_log.Verbose("Discarding inbound " + this.Type.ToString().ToLower() + " frame for SSRC " + synchronizationSource.ToString() + ". Processing failed.");
								}
							}
						}
					}
				}
			}
			finally
			{
				// Receive-size tracking and OnRaisedFrame run even when delivery failed or threw.
				if (this.Type == StreamType.Video)
				{
					var videoFrame = frame as VideoFrame;
					if (videoFrame != null)
					{
						UpdateMaxVideoSize(videoFrame, false);
					}
				}
				if (this.OnRaisedFrame != null)
				{
					try
					{
						this.OnRaisedFrame(frame);
					}
					catch (Exception ex)
					{
						_log.Error("Exception occurred while raising frame to the application code for media stream " + this.Id + ".", ex);
					}
				}
			}
		}

		/// <summary>
		/// Called from the framework when control frames should be sent.
		/// </summary>
		public void ProcessControlFrames(MediaControlFrame[] controlFrames)
		{
			// Outbound feedback is sent only when this stream receives media.
			if (this.Direction == StreamDirection.SendReceive || this.Direction == StreamDirection.ReceiveOnly)
			{
				//check for timing data
				foreach (var controlFrame in controlFrames)
				{
					// A FrameDecoded stat frame only logs the time from connection to the first
					// decoded frame and then ends the call, so no frame in that batch is sent.
					// Example: a frame decoded 350 ms after connecting logs 350ms; without a
					// connected timestamp the log shows 0ms.
					var statControlFrame = controlFrame as StatControlFrame;
                    if (statControlFrame != null)
                    {
                        if (statControlFrame.Type == StatControlFrameType.FrameDecoded)
                        {
                            var connectedTimestamp = this.ConnectedTimestamp;
                            var diff = (connectedTimestamp == -1) ? 0 : (int)((statControlFrame.Timestamp - connectedTimestamp) / Constants.TicksPerMillisecond);
                            _log.Info(this.Type.ToString() + " stream " + this.Id + " for connection " + this.ConnectionId + " took " + diff.ToString() + "ms to receive first frame.");
                            return;
                        }
                    }
				}

				// Filtering is skipped when the remote supports PLI, FIR and LRR. Frames go out
				// only if some remain and the transport has started.
				if (!RemoteSupportsNackPli || !RemoteSupportsCcmFir || !RemoteSupportsCcmLrr)
				{
					controlFrames = FilterOutboundControlFrames(controlFrames);
				}

				if (controlFrames.Length > 0)
				{
					var transport = _RtpTransport;
					if (transport != null && transport.State == MediaTransportState.Started)
					{
						transport.SendControlFrames(controlFrames);
					}
				}
			}
		}


        /// <summary>
        /// Called from the framework when control frame responses should be sent.
        /// </summary>
        public void ProcessControlFrameResponses(MediaControlFrame[] controlFrameResponses)
        {
            _log.Warn("Sending control frame responses is not currently supported.");
        }

		/// <summary>
		/// Fired when an outbound control frame is discarded.
		/// </summary>
		public event Action1<MediaControlFrame> OnDiscardOutboundControlFrame;

		// Rewrites key-frame requests the remote cannot handle. PLI becomes FIR; FIR becomes PLI;
		// LRR becomes FIR with each LRR sequence number, or PLI when only PLI is supported. A
		// frame with no supported alternative raises OnDiscardOutboundControlFrame and is dropped.
		// All other frames pass unchanged, in their original order.
		private MediaControlFrame[] FilterOutboundControlFrames(MediaControlFrame[] controlFrames)
		{
			var controlFramesSupported = new List<MediaControlFrame>();
			foreach (var controlFrame in controlFrames)
			{
				if (RemoteSupportsNackPli == false && controlFrame is PliControlFrame)
				{
					if (RemoteSupportsCcmFir == true)
					{
						var pliControlFrame = (PliControlFrame)controlFrame;
						// The FIR carries the current CCM sequence number, which is not advanced
						// here.
						controlFramesSupported.Add(new FirControlFrame(new FirEntry(GetCcmSequenceNumber()))
						{
							MediaSourceSynchronizationSource = pliControlFrame.MediaSourceSynchronizationSource
						});
					}
					else
					{
						if (this.OnDiscardOutboundControlFrame != null)
						{
							this.OnDiscardOutboundControlFrame(controlFrame);
						}
						if (NackPliPolicy == NackPliPolicy.Disabled)
						{
							_log.Debug("Discarding outbound PLI control frame (NACK PLI policy is disabled).");
						}
						else
						{
							_log.Debug("Discarding outbound PLI control frame (no support on remote).");
						}
					}
				}
				else if (RemoteSupportsCcmFir == false && controlFrame is FirControlFrame)
				{
					if (RemoteSupportsNackPli == true)
					{
						var firControlFrame = (FirControlFrame)controlFrame;
						controlFramesSupported.Add(new PliControlFrame()
						{
							MediaSourceSynchronizationSource = firControlFrame.MediaSourceSynchronizationSource
						});
					}
					else
					{
						if (this.OnDiscardOutboundControlFrame != null)
						{
							this.OnDiscardOutboundControlFrame(controlFrame);
						}
						if (CcmFirPolicy == CcmFirPolicy.Disabled)
						{
							_log.Debug("Discarding outbound FIR control frame (CCM FIR policy is disabled).");
						}
						else
						{
							_log.Debug("Discarding outbound FIR control frame (no support on remote).");
						}
					}
				}
				else if (RemoteSupportsCcmLrr == false && controlFrame is LrrControlFrame)
				{
					if (RemoteSupportsCcmFir == true)
					{
						var lrrControlFrame = (LrrControlFrame)controlFrame;
						var lrrEntries = lrrControlFrame.Entries;
						var firEntries = new FirEntry[lrrEntries.Length];
						for (var i = 0; i < lrrEntries.Length; i++)
						{
							var lrrEntry = lrrEntries[i];
							firEntries[i] = new FirEntry(lrrEntry.SequenceNumber);
						}
						controlFramesSupported.Add(new FirControlFrame(firEntries)
						{
							MediaSourceSynchronizationSource = lrrControlFrame.MediaSourceSynchronizationSource
						});
					}
					else if (RemoteSupportsNackPli == true)
					{
						var lrrControlFrame = (LrrControlFrame)controlFrame;
						controlFramesSupported.Add(new PliControlFrame()
						{
							MediaSourceSynchronizationSource = lrrControlFrame.MediaSourceSynchronizationSource
						});
					}
					else
					{
						if (this.OnDiscardOutboundControlFrame != null)
						{
							this.OnDiscardOutboundControlFrame(controlFrame);
						}
						if (CcmLrrPolicy == CcmLrrPolicy.Disabled)
						{
							_log.Debug("Discarding outbound LRR control frame (CCM LRR policy is disabled).");
						}
						else
						{
							_log.Debug("Discarding outbound LRR control frame (no support on remote).");
						}
					}
				}
				else
				{
					controlFramesSupported.Add(controlFrame);
				}
			}
			return controlFramesSupported.ToArray();
		}

		// Inbound feedback concerns what this stream sends, so it is passed on only in SendOnly or
		// SendReceive.
		internal void ReceiveControlFrames(MediaControlFrame[] controlFrames)
		{
			if (this.Direction == StreamDirection.SendReceive || this.Direction == StreamDirection.SendOnly)
			{
				RaiseControlFrames(controlFrames);
			}
		}

		/// <summary>
		/// Raises the control frames.
		/// </summary>
		protected internal void RaiseControlFrames(MediaControlFrame[] controlFrames)
		{
			// Each frame is stamped with this stream's ID before the application and the enabled
			// inputs see it; disabled inputs get nothing. The per-report loss logging runs only
			// when debug and verbose logging are both on.
			foreach (var ccontrolFrame in controlFrames)
			{
				ccontrolFrame.StreamId = this.Id;
			}

			if (this.OnRaiseControlFrames != null)
			{
				try
				{
					this.OnRaiseControlFrames(controlFrames);
				}
				catch (Exception ex)
				{
					_log.Error("Exception occurred while raising control frames to the application code for media stream " + this.Id + ".", ex);
				}
			}

			foreach (var input in this.Inputs)
			{
				if (input.Disabled == false)
				{
					if (_log.IsDebugEnabled)
					{
						foreach (var controlFrame1 in controlFrames)
						{
							if (controlFrame1 is ReportControlFrame)
							{
								foreach (var reportBlock in ((ReportControlFrame)controlFrame1).ReportBlocks)
								{
									if (_log.IsVerboseEnabled)
									{
										_log.Verbose("Feedback report (" + input.OutputFormat.FullName + "): " + Utility.FormatDoubleAsPercent(reportBlock.PercentLost, 2) + " packet loss (" + reportBlock.CumulativeNumberOfPacketsLost.ToString() + " cumulative packets lost)");
									}
								}
							}
						}
					}
					input.ProcessControlFrames(controlFrames);
				}
			}
		}


        /// <summary>
        /// Gets the first output.
        /// </summary>
        public TIInput Output
        {
			get { return _Outputs.Value; }
        }
        /// <summary>
        /// Gets the outputs.
        /// </summary>
        public TIInput[] Outputs
        {
			get { return _Outputs.Values; }
        }
        /// <summary>
        /// Adds the specified output.
        /// </summary>
        /// <param name="output">The output to add.</param>
        public void AddOutput(TIInput output)
        {
            if (output == null)
            {
                throw new Exception("Cannot add null output to " + this.Label + ".");
            }
            _Outputs.Add(output);
        }
        /// <summary>
        /// Adds the specified outputs.
        /// </summary>
        /// <param name="outputs">The outputs to add.</param>
        public void AddOutputs(TIInput[] outputs)
        {
            if (outputs == null)
            {
                throw new Exception("Cannot add null outputs to " + this.Label + ".");
            }
            foreach (var output in outputs)
            {
                AddOutput(output);
            }
        }
		/// <summary>
        /// Removes the specified output.
        /// </summary>
        /// <param name="output">The output to remove.</param>
		public bool RemoveOutput(TIInput output)
        {
            if (output == null)
            {
                throw new Exception("Cannot remove null output from " + this.Label + ".");
            }
            return _Outputs.Remove(output);
        }
        /// <summary>
        /// Removes the specified outputs.
        /// </summary>
        /// <param name="outputs">The outputs to remove.</param>
		public void RemoveOutputs(TIInput[] outputs)
        {
            if (outputs == null)
            {
                throw new Exception("Cannot remove null outputs from " + this.Label + ".");
            }
            foreach (var output in outputs)
            {
				RemoveOutput(output);
            }
        }
        /// <summary>
        /// Removes all of the outputs.
        /// </summary>
		public void RemoveOutputs()
        {
			RemoveOutputs(this.Outputs);
        }

		/// <summary>
		/// Gets the first input.
		/// </summary>
		public TIOutput Input
		{
			get { return _Inputs.Value; }
		}
		/// <summary>
		/// Gets the inputs.
		/// </summary>
		public TIOutput[] Inputs
		{
			get { return _Inputs.Values; }
		}
		/// <summary>
		/// Adds the specified input.
		/// </summary>
		/// <param name="input">The input to add.</param>
		public void AddInput(TIOutput input)
		{
			if (input == null)
			{
				throw new Exception("Cannot add null input to " + this.Label + ".");
			}
			_Inputs.Add(input);
			// Adding or removing an input recalculates the cached minimum output bitrate, which
			// MaxInputBitrate uses as its floor.
			CalculateMinOutputBitrate();
		}
		/// <summary>
		/// Adds the specified inputs.
		/// </summary>
		/// <param name="inputs">The inputs to add.</param>
		public void AddInputs(TIOutput[] inputs)
		{
			if (inputs == null)
			{
				throw new Exception("Cannot add null inputs to " + this.Label + ".");
			}
			foreach (var input in inputs)
			{
				AddInput(input);
			}
		}
		/// <summary>
		/// Removes the specified input.
		/// </summary>
		/// <param name="input">The input to remove.</param>
		public bool RemoveInput(TIOutput input)
		{
			if (input == null)
			{
				throw new Exception("Cannot remove null input from " + this.Label + ".");
			}
			var callback = _Inputs.Remove(input);
			CalculateMinOutputBitrate();
			return callback;
		}
		/// <summary>
		/// Removes the specified inputs.
		/// </summary>
		/// <param name="inputs">The inputs to remove.</param>
		public void RemoveInputs(TIOutput[] inputs)
		{
			if (inputs == null)
			{
				throw new Exception("Cannot remove null inputs from " + this.Label + ".");
			}
			foreach (var input in inputs)
			{
				RemoveInput(input);
			}
		}
		/// <summary>
		/// Removes all of the inputs.
		/// </summary>
		public void RemoveInputs()
		{
			RemoveInputs(this.Inputs);
		}

		// The largest MinOutputBitrate among the inputs, or -1 without inputs. A value below zero
		// is replaced by the next input's value. Example: inputs reporting 200 and 500 give 500,
		// and -1 followed by 200 gives 200.
		private int _MinOutputBitrate = -1;
		private void CalculateMinOutputBitrate()
		{
			_MinOutputBitrate = -1;
			if (Inputs != null)
			{
				foreach (var input in Inputs)
				{
					_MinOutputBitrate = (_MinOutputBitrate < 0) ? input.MinOutputBitrate : MathAssistant.Max(_MinOutputBitrate, input.MinOutputBitrate);
				}
			}
		}

		// Derived from which elements are attached. Inputs make the stream able to send, outputs
		// make it able to receive, and having neither gives Inactive.
		internal override StreamDirection DirectionCapabilities
		{
			get
			{
				var hasInputs = (Inputs.Length > 0);
				var hasOutputs = (Outputs.Length > 0);
				if (hasInputs && hasOutputs)
				{
					return StreamDirection.SendReceive;
				}
				else if (hasInputs)
				{
                    return StreamDirection.SendOnly;
				}
				else if (hasOutputs)
				{
                    return StreamDirection.ReceiveOnly;
				}
				else
				{
                    return StreamDirection.Inactive;
				}
			}
		}

        // Both SDP hooks do nothing and report no error, so passing a description to the stream as
        // an element has no effect.
        public Error ProcessSdpMediaDescriptionFromOutput(Sdp.MediaDescription mediaDescription, bool isOffer, bool isLocalDescription)
        {
            return null;
        }
        public Error ProcessSdpMediaDescriptionFromInput(Sdp.MediaDescription mediaDescription, bool isOffer, bool isLocalDescription)
        {
            return null;
        }

		internal override MediaDescriptionManagerBase MediaDescriptionManager
		{
			get { return _MediaStreamMediaDescriptionManager; }
		}

		// Chooses the direction to write into a description. On renegotiation, offers with a
		// pending change use the pending local direction, and everything else uses Direction.
		// Otherwise LocalDirection is defaulted to the capabilities or clamped to them; offers
		// then use LocalDirection and answers use Direction. Example: a LocalDirection of SendOnly
		// with only outputs attached becomes Inactive, while SendReceive is never reduced by the
		// clamp.
		private StreamDirection RestrictDirection(bool isOffer, bool isRenegotiation)
		{
			var direction = (isOffer && RenegotiationPending) ? PendingLocalDirection : Direction;

			if (isRenegotiation == false)
			{
				if (LocalDirection == StreamDirection.Unset)
				{
					LocalDirection = DirectionCapabilities;
				}
				else
				{
					//direction capabilities may have changed since negotiation.
					//update the local direction according to the new capabilities.
					//
					//RTCRtpTransceiver.SetDirection
					//
					//Changing the direction from sendrecv to sendonly for an
					//RTCRtpTransceiver prevents incoming data from being processed.
					//If the media type is video, this means that the local video
					//renderer will stay up with the last frame, frozen, while audio
					//data will continue to be processed until the queue has overflowed.
					//
					//Changing the direction from sendrecv to recvonly prevents the
					//RTCRtpTransceiver's RTCRtpSender from sending data.
					//
					//Changing to or from the inactive direction will have both of the
					//same effects as described above.
					if (DirectionCapabilities == StreamDirection.ReceiveOnly)
					{
						//limit it to receivable streams
						if (LocalDirection == StreamDirection.SendOnly)
						{
							LocalDirection = StreamDirection.Inactive;
						}
					}
					else if (DirectionCapabilities == StreamDirection.SendOnly)
					{
						//limit it to sendable streams
						if (LocalDirection == StreamDirection.ReceiveOnly)
						{
							LocalDirection = StreamDirection.Inactive;
						}
					}
					else if (DirectionCapabilities == StreamDirection.Inactive)
					{
						//limit it to inactive streams
						LocalDirection = StreamDirection.Inactive;
					}
				}

				if (isOffer)
				{
					direction = LocalDirection;
				}
				else
				{
					direction = Direction;
				}
			}
			return direction;
		}

		internal override Sdp.MediaDescription CreateSdpMediaDescription(Sdp.Message sdpMessage, bool supportSdes, bool isOffer, bool isRenegotiation, BundlePolicy bundlePolicy)
		{
			// From here on, the policy setters refuse upgrades and the lazy configs ignore their
			// policies.
			_StartedOriginalNegotiation = true;

			RtpParameters.CanonicalName = LocalCanonicalName;

			// The RTCP core transport is used for the likely secondary address when it exists
			// separately.
			var coreTransport = this.CoreTransportRtcp == null ? this.CoreTransportRtp : this.CoreTransportRtcp;
			var likelySecondaryTransportAddress = ObtainLikelyTransportAddress(coreTransport);

			var direction = RestrictDirection(isOffer, isRenegotiation);

			// Records every rtpmap already in the message so this stream reuses their numbers. If
			// one payload type appears with two different descriptions, description creation
			// throws.
			foreach (var remoteMediaDescription in sdpMessage.MediaDescriptions)
			{
				foreach (var attribute in remoteMediaDescription.GetRtpMapAttributes())
				{
					Sdp.Rtp.MapAttribute registeredAttribute = null;
					var payloadType = attribute.PayloadType;
					var payloadTypeDescription = payloadType.ToString();
					var attributeDescription = SessionDescriptionManager.GetAttributeDescription(attribute);
					if (_FormatsRegisteredByOtherStreamsByPT.TryGetValue(payloadTypeDescription, out registeredAttribute))
					{
						var registeredAttributeDescription = SessionDescriptionManager.GetAttributeDescription(registeredAttribute);
						if (attributeDescription != registeredAttributeDescription)
						{
							throw new Exception(string.Format("Payload type {0} was already registered for format {1}, but a stream has attempted to register another format {2} with that payload type.", payloadTypeDescription, registeredAttributeDescription, attributeDescription));
						}
					}
					else
					{
						_FormatsRegisteredByOtherStreamsByPT.Add(payloadTypeDescription, attribute);
					}
					_FormatsRegisteredByOtherStreamsByDescription[attributeDescription] = attribute;
				}
			}

            RegisterPayloadTypes();

			var requirements = new MediaStreamMediaDescriptionRequirements<TFormat>()
			{
				MultiplexingSupported = this.MultiplexingSupported,
				Direction = direction,
				LikelySecondaryTransportAddress = likelySecondaryTransportAddress,
                Formats = _LocalFormatRegistry.Values,
				LocalBandwidth = this.LocalBandwidth,
				RembPolicy = _RembPolicy,
				RedFecPolicy = this.RedFecPolicy,
				NackPolicy = this.NackPolicy,
				NackPliPolicy = this.NackPliPolicy,
				CcmFirPolicy = this.CcmFirPolicy,
				CcmLrrPolicy = this.CcmLrrPolicy,
				AbsoluteSenderTimePolicy = this.AbsoluteSenderTimePolicy,
				AbsoluteSenderTimeLocalDirection = this.AbsoluteSenderTimeLocalDirection,
				SdesMidPolicy = this.SdesMidPolicy,
				SdesMidLocalDirection = this.SdesMidLocalDirection,
                SdesRtpStreamIdPolicy = this.SdesRtpStreamIdPolicy,
                SdesRtpStreamIdLocalDirection = this.SdesRtpStreamIdLocalDirection,
                SdesRepairedRtpStreamIdPolicy = this.SdesRepairedRtpStreamIdPolicy,
                SdesRepairedRtpStreamIdLocalDirection = this.SdesRepairedRtpStreamIdLocalDirection,
				BundlePolicy = bundlePolicy,
			};
			PopulateProperties(requirements);

			// The manager builds the description. The directions, multiplexing and NACK outcome it
			// settled on are then copied back into the stream.
			var callback = _MediaStreamMediaDescriptionManager.CreateSdpMediaDescription(requirements, sdpMessage, isOffer, isRenegotiation);
			ExtractPropertiesFromManager();
			return callback;
		}

		// A direction is overwritten only when the manager has a value, so an Unset result keeps
		// the stream's own setting. NACK buffering and the header extension registry are always
		// taken over.
		private void ExtractPropertiesFromManager()
		{
			this.MultiplexingSupported = _MediaStreamMediaDescriptionManager.MultiplexingSupported;
			if (_MediaStreamMediaDescriptionManager.LocalDirection != StreamDirection.Unset)
			{
                this.LocalDirection = _MediaStreamMediaDescriptionManager.LocalDirection;
			}
            if (_MediaStreamMediaDescriptionManager.AbsoluteSenderTimeLocalDirection != StreamDirection.Unset)
            {
                this.AbsoluteSenderTimeLocalDirection = _MediaStreamMediaDescriptionManager.AbsoluteSenderTimeLocalDirection;
            }
			if (_MediaStreamMediaDescriptionManager.SdesMidLocalDirection != StreamDirection.Unset)
			{
                this.SdesMidLocalDirection = _MediaStreamMediaDescriptionManager.SdesMidLocalDirection;
			}
            if (_MediaStreamMediaDescriptionManager.SdesRtpStreamIdLocalDirection != StreamDirection.Unset)
            {
                this.SdesRtpStreamIdLocalDirection = _MediaStreamMediaDescriptionManager.SdesRtpStreamIdLocalDirection;
            }
            if (_MediaStreamMediaDescriptionManager.SdesRepairedRtpStreamIdLocalDirection != StreamDirection.Unset)
            {
                this.SdesRepairedRtpStreamIdLocalDirection = _MediaStreamMediaDescriptionManager.SdesRepairedRtpStreamIdLocalDirection;
            }
			this.NackEnabled = _MediaStreamMediaDescriptionManager.NackEnabled;
            this.RtpHeaderExtensionRegistry = _MediaStreamMediaDescriptionManager.RtpHeaderExtensionRegistry;
		}

		private bool PayloadTypeIsRegistered(int payloadType)
		{
			return GetRegisteredFormat(payloadType) != null;
		}

		// A linear scan that returns the first registered format with that number, or null.
		private TFormat GetRegisteredFormat(int payloadType)
		{
            foreach (var format in _PayloadTypeRegistry)
            {
                if (format.RegisteredPayloadType == payloadType)
                {
                    return format;
                }
            }
            return default(TFormat);
		}

        // Assigns payload types to the formats this stream can use and rebuilds the local
        // registry. Before any remote description, numbers are allocated here; afterwards,
        // AddLocalFormat adopts the remote numbers. RED and ULPFEC are appended for video when
        // RED/FEC is negotiated and at least one format got a number; they use that first numbered
        // format's clock rate.
        private void RegisterPayloadTypes()
		{
            //on subsequent calls, we want to leave the payload type registry alone unless remote formats have been received
            if (_RemoteFormatRegistry.Count == 0)
            {
                _PayloadTypeRegistry.Clear();
            }

            _LocalFormatRegistry.RemoveAll();
			var clockRate = 0;
            var direction = this.DirectionCapabilities;
            TFormatCollection formats;
            // Formats come from the inputs when only sending and from the outputs when only
            // receiving. For every other direction, including SendReceive and Inactive, formats
            // come from both, deduplicated.
            if (direction == StreamDirection.SendOnly)
            {
                formats = ObtainInputFormats();
            }
            else if (direction == StreamDirection.ReceiveOnly)
            {
                formats = ObtainOutputFormats();
            }
            else
            {
                formats = ObtainInputOutputFormatsIntersection();
            }
			for (var i = 0; i < formats.Count; i++)
			{
				var payloadType = -1;
				var format = formats.Values[i];
				if (_RemoteFormatRegistry.Count == 0)
				{
					var value = new Sdp.Rtp.MapAttribute(-1, format.Name, format.ClockRate, format.Parameters);
					// H264 also gets fmtp parameters. profile-level-id is the profile text
					// followed by the level text when both exist, for example "aa" and "bb" give
					// "aabb". level-asymmetry-allowed is 1 when the level is not strict, and the
					// packetization mode is added when set.
					if (format.Name.Equals(VideoFormat.H264Name, StringComparison.OrdinalIgnoreCase))
					{
						var formatParameters = new Sdp.FormatParametersAttribute(format.RegisteredPayloadType);
                        if (format.Profile != null && format.Level != null)
                        {
                            formatParameters.SetFormatSpecificParameter("profile-level-id", string.Join("", new string[] { format.Profile, format.Level }));
                        }
						if (format.LevelIsStrict == false)
						{
							formatParameters.SetFormatSpecificParameter("level-asymmetry-allowed", "1");
						}
						if (format.PacketizationMode != null)
						{
							formatParameters.SetFormatSpecificParameter("packetization-mode", format.PacketizationMode);
						}
						value.RelatedFormatParametersAttribute = formatParameters;
					}
					Sdp.Rtp.MapAttribute registeredMapAttribute = null;
					// A static payload type is used unless the session already bound that number
					// to a different description. In that case the error is logged, and the format
					// keeps -1, so AddLocalFormat leaves it out.
					if (format.StaticPayloadType >= 0)
					{
						var typeDescription = format.StaticPayloadType.ToString();
						if (_FormatsRegisteredByOtherStreamsByPT.TryGetValue(typeDescription, out registeredMapAttribute))
						{
							var registeredAttributeDescription = SessionDescriptionManager.GetAttributeDescription(registeredMapAttribute);
							var attributeDescription = SessionDescriptionManager.GetAttributeDescription(value);
							if (attributeDescription == registeredAttributeDescription)
							{
                                payloadType = format.StaticPayloadType;
							}
							else
							{
								_log.Error("Payload type " + typeDescription + " for " + format.FullName + " is already registered by another stream.");
							}
						}
						else
						{
                            payloadType = format.StaticPayloadType;
						}
					}
					else
					{
                        // A dynamic format reuses the number of an identical description seen
                        // before, so a repeated offer keeps its numbers. Otherwise the counter
                        // skips numbers already taken. Example: with the counter at 96 and 96
                        // taken, format A gets 97 and the next new format gets 98. A format pushed
                        // past 127 is logged and left out.
                        payloadType = _RtpPayloadTypeDynamicOffset++;

						var attributeDescription = SessionDescriptionManager.GetAttributeDescription(value);
						if (_FormatsRegisteredByOtherStreamsByDescription.TryGetValue(attributeDescription, out registeredMapAttribute))
						{
							payloadType = registeredMapAttribute.PayloadType;
						}
						else
						{
                            while (_FormatsRegisteredByOtherStreamsByPT.ContainsKey(payloadType.ToString()))
							{
                                payloadType = _RtpPayloadTypeDynamicOffset++;
							}
							if (payloadType > _RtpPayloadTypeMaxOffset)
							{
                                _log.Error("Cannot add format " + format + ". Maximum dynamic payload types exceeded.");
                                payloadType = -1;
							}
							else
							{
								value.PayloadType = payloadType;
								_FormatsRegisteredByOtherStreamsByPT.Add(payloadType.ToString(), value);
								_FormatsRegisteredByOtherStreamsByDescription.Add(attributeDescription, value);
							}
						}
					}
				}
                // The number is written onto the format itself. -1 means unassigned, and
                // AddLocalFormat leaves such a format out unless a remote format supplies a
                // number.
                format.RegisteredPayloadType = payloadType;
                AddLocalFormat(format);
                if (format.RegisteredPayloadType >= 0)
                {
                    if (clockRate == 0)
                    {
                        clockRate = format.ClockRate;
                    }
                }
			}

			if (this.RedFecPolicy == RedFecPolicy.Negotiated && clockRate > 0)
			{
				if (this.Type == StreamType.Video)
				{
					// RED and ULPFEC take the next two counter values, for example 99 and 100
					// after the example above. When remote formats exist, AddLocalFormat replaces
					// these with the matching remote numbers.
					var redPayloadType = _RtpPayloadTypeDynamicOffset++;
					AddLocalFormat(CreateFormat(MediaFormat<TFormat>.RedName, clockRate, null, redPayloadType));
					var ulpFecPayloadType = _RtpPayloadTypeDynamicOffset++;
					AddLocalFormat(CreateFormat(MediaFormat<TFormat>.UlpFecName, clockRate, null, ulpFecPayloadType));
				}
				else
				{
					_log.Debug("FEC is only supported for video streams.");
				}
			}
		}

        // With a remote registry, the local format takes the number of an equivalent remote
        // format. Failing that, it takes the number of the first compatible remote format whose
        // number is still free locally, after the two formats are updated toward each other. Only
        // numbered formats enter the local registry, and the payload-type registry keeps the first
        // format seen for each number.
        private void AddLocalFormat(TFormat format)
        {
            var registeredPayloadType = format.RegisteredPayloadType;
            if (_RemoteFormatRegistry.Count > 0)
            {
                var equivalent = _RemoteFormatRegistry.GetEquivalent(format);
                if (equivalent == null)
                {
                    foreach (var remoteFormat in _RemoteFormatRegistry.GetCompatibles(format))
                    {
                        if (_LocalFormatRegistry.GetByPayloadType(remoteFormat.RegisteredPayloadType.ToString()) == null)
                        {
                            equivalent = remoteFormat;
                            equivalent.UpdateToCompatible(format);
                            format.UpdateToCompatible(equivalent);
                            break;
                        }
                    }
                }
                if (equivalent != null)
                {
                    format.RegisteredPayloadType = equivalent.RegisteredPayloadType;
                    registeredPayloadType = equivalent.RegisteredPayloadType;
                }
            }
            if (format.RegisteredPayloadType >= 0)
            {
                _LocalFormatRegistry.Add(format);
                if (PayloadTypeIsRegistered(registeredPayloadType) == false)
                {
                    if (format.RegisteredPayloadType >= 0)
                    {
                        _PayloadTypeRegistry.Add(format);
                    }
                }
            }
        }

        // Clones the inputs' output formats, deduplicated by equivalence, in input order.
        private TFormatCollection ObtainInputFormats()
        {
			var formats = CreateMediaFormatCollection();
			foreach (var input in Inputs)
			{
				if (!formats.HasEquivalent(input.OutputFormat))
				{
					formats.Add(input.OutputFormat.Clone());
				}
			}
			return formats;
        }

        private TFormatCollection ObtainOutputFormats()
        {
			var formats = CreateMediaFormatCollection();
			foreach (var output in Outputs)
			{
				if (!formats.HasEquivalent(output.InputFormat))
				{
					formats.Add(output.InputFormat.Clone());
				}
			}
			return formats;
        }

        // Adds formats from the inputs, then from the outputs, skipping any equivalent to one
        // already added, so the result holds every format from either side.
        private TFormatCollection ObtainInputOutputFormatsIntersection()
		{
			var formats = CreateMediaFormatCollection();
			foreach (var input in Inputs)
			{
				if (!formats.HasEquivalent(input.OutputFormat))
				{
					formats.Add(input.OutputFormat.Clone());
				}
			}
			foreach (var output in Outputs)
			{
				if (!formats.HasEquivalent(output.InputFormat))
				{
					formats.Add(output.InputFormat.Clone());
				}
			}
			return formats;
		}

		// For each remote format, finds the local equivalent, or else a compatible local format
		// whose number also appears in the remote registry, updating both to match. The result
		// holds local format objects in remote order; remote formats without a match are left out.
		private TFormatCollection ObtainLocalRemoteFormatsUnion()
		{
			var formats = CreateMediaFormatCollection();
			foreach (var remoteFormat in _RemoteFormatRegistry.Values)
			{
				var equivalent = _LocalFormatRegistry.GetEquivalent(remoteFormat);
				if (equivalent == null)
				{
					foreach (var compatible in _LocalFormatRegistry.GetCompatibles(remoteFormat))
					{
						if (_RemoteFormatRegistry.GetByPayloadType(compatible.RegisteredPayloadType.ToString()) != null)
						{
							equivalent = compatible;
							equivalent.UpdateToCompatible(remoteFormat);
							remoteFormat.UpdateToCompatible(equivalent);
							break;
						}
					}
				}
				if (equivalent != null)
				{
                    formats.Add(equivalent);
				}
			}
			return formats;
		}

		private bool RemoteSupportsCcmFir
		{
			get { return _MediaStreamMediaDescriptionManager.RemoteSupportsCcmFir; }
		}

		private bool RemoteSupportsCcmLrr
		{
			get { return _MediaStreamMediaDescriptionManager.RemoteSupportsCcmLrr; }
		}
		private bool RemoteSupportsNackPli
		{
			get { return _MediaStreamMediaDescriptionManager.RemoteSupportsNackPli; }
		}

		// When a renegotiation is pending and the stream is not bundled, the pending local
		// direction takes effect here.
		protected internal override void ProcessCachedSettings()
		{
			base.ProcessCachedSettings();
            if (this.RenegotiationPending && !this.Bundled)
            {
                this.LocalDirection = this.PendingLocalDirection;
            }
		}

		private bool AnyInputIsSynchronizable()
		{
			foreach (var input in Inputs)
			{
				if (input.OutputSynchronizable)
				{
					return true;
				}
			}
			return false;
		}

		// Chosen once; a non-empty ID is kept on later calls. When an input is synchronizable and
		// input synchronization is on, the local media ID is used, or a fixed literal if there is
		// no local media, so streams sharing local media share the ID. Otherwise a freshly
		// generated ID is used.
		private void UpdateLocalDescriptionMediaId()
		{
			if (string.IsNullOrEmpty(LocalDescriptionMediaId))
			{
				if (AnyInputIsSynchronizable() && this.InputSynchronizationDisabled == false)
				{
					if (this.LocalMedia == null)
					{
						LocalDescriptionMediaId = "bG9jYWwtbWVkaWE";
					}
					else
					{
						LocalDescriptionMediaId = LocalMedia.Id;
					}
				}
				else
				{
					LocalDescriptionMediaId = Utility.GenerateId();
				}
			}
		}

		// Also chosen once. It is the local track's ID when a track exists; otherwise it is a
		// fixed literal that differs between audio and other stream types.
		private void UpdateLocalDescriptionTrackId()
		{
			if (string.IsNullOrEmpty(LocalDescriptionTrackId))
			{
				if (LocalTrack == null)
				{
                    if (this.Type == StreamType.Audio)
                    {
                        this.LocalDescriptionTrackId = "YXVkaW8tdHJhY2s";
                    }
                    else
                    {
                        this.LocalDescriptionTrackId = "dmlkZW8tdHJhY2s";
                    }
				}
				else
				{
					LocalDescriptionTrackId = LocalTrack.Id;
				}
			}
		}

		// Pushes the registry to the bundle transports of the RTP and RTCP core transports. The
		// bundle core transport is not updated here.
		internal HeaderExtensionRegistry RtpHeaderExtensionRegistry
		{
			get
			{
				return _RtpHeaderExtensionRegistry;
			}
			set
			{
				_RtpHeaderExtensionRegistry = value;

				var coreTransportRtp = this.CoreTransportRtp;
				var coreTransportRtcp = this.CoreTransportRtcp;
				if (coreTransportRtp != null)
				{
					coreTransportRtp.BundleTransport.HeaderExtensionRegistry = value;
				}
				if (coreTransportRtcp != null)
				{
					coreTransportRtcp.BundleTransport.HeaderExtensionRegistry = value;
				}
			}
		}

		// Applies one local or remote media description. For a local description it fills in the
		// local IDs and rejects any rtpmap that fails validation; for a remote one it rebuilds the
		// remote format registry. Both then run the manager, register transport listeners, record
		// SSRCs, set negotiated formats and pick the send and receive formats. The manager's error
		// is returned only after all of these steps have run.
		internal override VALMEBEX.IceLink.Error ProcessSdpMediaDescription(Sdp.Message sdpMessage, Sdp.MediaDescription sdpMediaDescription, int index, bool isLocalDescription, bool isOffer, bool isRenegotiation)
		{
			var requirements = new MediaStreamMediaDescriptionRequirements<TFormat>
			{
                AbsoluteSenderTimeLocalDirection = AbsoluteSenderTimeLocalDirection,
				SdesMidLocalDirection = SdesMidLocalDirection,
                SdesRtpStreamIdLocalDirection = SdesRtpStreamIdLocalDirection,
                SdesRepairedRtpStreamIdLocalDirection = SdesRepairedRtpStreamIdLocalDirection,
                MultiplexingSupported = MultiplexingSupported,
				AbsoluteSenderTimePolicy = AbsoluteSenderTimePolicy,
				SdesMidPolicy = SdesMidPolicy,
                SdesRtpStreamIdPolicy = SdesRtpStreamIdPolicy,
                SdesRepairedRtpStreamIdPolicy = SdesRepairedRtpStreamIdPolicy,
				RembPolicy = _RembPolicy,
				NackPolicy = this.NackPolicy,
				NackPliPolicy = this.NackPliPolicy,
				CcmFirPolicy = this.CcmFirPolicy,
				CcmLrrPolicy = this.CcmLrrPolicy,
				RedFecPolicy = this.RedFecPolicy
			};

			var types = Sdp.Rtp.Media.GetPayloadTypes(sdpMediaDescription.Media.FormatDescription);
			if (isLocalDescription)
			{
				UpdateLocalDescriptionMediaId();
				UpdateLocalDescriptionTrackId();

				foreach (var input in this.Inputs)
				{
					input.ProcessSdpMediaDescriptionFromOutput(sdpMediaDescription, isOffer, isLocalDescription);
				}
				foreach (var output in this.Outputs)
				{
					output.ProcessSdpMediaDescriptionFromInput(sdpMediaDescription, isOffer, isLocalDescription);
				}

				// Each local rtpmap must match a registered or local format. The first one that
				// does not ends processing with LocalDescriptionError before the manager runs.
				foreach (var attribute in sdpMediaDescription.GetRtpMapAttributes())
				{
					var format = CreateFormat(attribute, attribute.RelatedFormatParametersAttribute);
					if (ValidateMapAttribute(format, isLocalDescription) == false)
					{
						var errorMessage = string.Format("Invalid local map attribute {0}.", attribute.ToString());
						return new Error(ErrorCode.LocalDescriptionError, new Exception(errorMessage));
					}
				}
                EncodingInfo[] sendEncodings = null;

				// Send encodings are read from the stream's Info when it is available, and stay
				// null otherwise.
				var mediaInfo = this.Info;
				if (mediaInfo != null)
				{
                    sendEncodings = mediaInfo.SendEncodings;
				}
                requirements.CanonicalName = LocalCanonicalName;
				requirements.LocalDescriptionMediaId = this.LocalDescriptionMediaId;
				requirements.LocalDescriptionTrackId = this.LocalDescriptionTrackId;
				requirements.SimulcastMode = this.SimulcastMode;
                requirements.SimulcastDraftVersion = this.SimulcastDraftVersion;
                requirements.SendEncodings = sendEncodings;
			}
			else
			{
				// The remote registry is rebuilt from scratch for each remote description, so
				// formats the remote dropped disappear from it.
				_RemoteFormatRegistry.RemoveAll();

				//set list of compatible RTP map attributes
				foreach (var attribute in sdpMediaDescription.GetRtpMapAttributes())
				{
					var format = CreateFormat(attribute, attribute.RelatedFormatParametersAttribute);
					if (ValidateMapAttribute(format, isLocalDescription))
					{
						_RemoteFormatRegistry.Add(format);
					}
				}

				//look for IANA RTP map attributes and add them to RemoteFormatRegistry
				if (types != null)
				{
					// Payload types listed on the media line without an rtpmap are looked up as
					// IANA static map attributes. Each one found is added unless an equivalent is
					// already present.
					TFormat ianaFormat = default(TFormat);
					foreach (var type in types)
					{
						var attribute = VALMEBEX.IceLink.Sdp.Rtp.MapAttribute.GetIanaMapAttribute(type);
						if (attribute != null)
						{
							ianaFormat = CreateFormat(attribute, attribute.RelatedFormatParametersAttribute);
							if ((_RemoteFormatRegistry.GetEquivalent(ianaFormat) == null) && ValidateMapAttribute(ianaFormat, isLocalDescription))
							{
								_RemoteFormatRegistry.Add(ianaFormat);
							}
						}
					}
				}

				foreach (var input in this.Inputs)
				{
					input.ProcessSdpMediaDescriptionFromOutput(sdpMediaDescription, isOffer, isLocalDescription);
				}
				foreach (var output in this.Outputs)
				{
					output.ProcessSdpMediaDescriptionFromInput(sdpMediaDescription, isOffer, isLocalDescription);
				}
			}

			PopulateProperties(requirements);

			var error = _MediaStreamMediaDescriptionManager.ProcessSdpMediaDescription(requirements, sdpMessage, index, isLocalDescription, isRenegotiation, isOffer);
			ExtractPropertiesFromManager();

			if (_MediaStreamMediaDescriptionManager.RemoteDirection != StreamDirection.Unset)
			{
				this.RemoteDirection = _MediaStreamMediaDescriptionManager.RemoteDirection;
			}
			this.RemoteBandwidth = _MediaStreamMediaDescriptionManager.RemoteBandwidth;

            // The manager's SSRCs and the media-line payload types are registered with every core
            // transport the stream has, so each can route packets to this stream's listener.
            var localSynchronizationSources = _MediaStreamMediaDescriptionManager.LocalSynchronizationSources;
            var remoteSynchronizationSources = _MediaStreamMediaDescriptionManager.RemoteSynchronizationSources;

            var coreTransportRtp = this.CoreTransportRtp;
            var rtpTransport = this.RtpTransport;
            if (coreTransportRtp != null && rtpTransport != null)
			{
				coreTransportRtp.BundleTransport.AddRtpListener(rtpTransport.Listener, localSynchronizationSources, remoteSynchronizationSources, types);
			}
			var coreTransportRtcp = this.CoreTransportRtcp;
			if (coreTransportRtcp != null && rtpTransport != null)
			{
				coreTransportRtcp.BundleTransport.AddRtpListener(rtpTransport.Listener, localSynchronizationSources, remoteSynchronizationSources, types);
			}
			var bundleCoreTransport = this.BundleCoreTransport;
			if (bundleCoreTransport != null && rtpTransport != null)
			{
				bundleCoreTransport.BundleTransport.AddRtpListener(rtpTransport.Listener, localSynchronizationSources, remoteSynchronizationSources, types);
			}

            // SSRCs and RTP stream IDs are paired by index, taken from the local description's
            // lists or from the remote's. Example: SSRCs [1111, 2222, 3333] with IDs [h, l] give
            // 3333 a null ID. Repaired IDs are always recorded as null here.
            var localRtpStreamIds = isLocalDescription ? _MediaStreamMediaDescriptionManager.LocalSendRtpStreamIds : _MediaStreamMediaDescriptionManager.RemoteSendRtpStreamIds;
            var sourcesCount = isLocalDescription ? localSynchronizationSources.Length : remoteSynchronizationSources.Length;
            var sources = isLocalDescription ? localSynchronizationSources : remoteSynchronizationSources;
            for (var i = 0; i < sourcesCount; i++)
            {
                var localSynchronizationSource = sources[i];
                var localRtpStreamId = i < localRtpStreamIds.Length ? localRtpStreamIds[i] : null;
                string localRepairedRtpStreamId = null;
                this.RtpParameters.AddSynchronizationSource(localSynchronizationSource, localRtpStreamId, localRepairedRtpStreamId, isLocalDescription);
            }

			// Newly negotiated formats join the enabled send list unless the application already
			// holds them in either list.
			this.SetNegotiatedFormats(sdpMediaDescription);
			lock (_InputFormatsLock)
			{
				foreach (var negotiatedFormat in this.RtpParameters.NegotiatedFormats)
				{
					if (!_InputFormats.Contains(negotiatedFormat) && !_DisabledInputFormats.Contains(negotiatedFormat))
					{
						_InputFormats.Add(negotiatedFormat);
					}
				}
			}

            // A local offer is not yet negotiated, so its own LocalDirection decides; otherwise
            // the combined Direction does. ReceiveOnly gives only an output format, SendOnly only
            // an input format, SendReceive both and Inactive neither. Any other direction, such as
            // Unset, sends the preferred format and receives nothing.
            var direction = (isOffer && isLocalDescription) ? this.LocalDirection : this.Direction;

            if (direction == StreamDirection.ReceiveOnly)
            {
                this.InputFormat = default(TFormat);
                this.OutputFormat = this.PreferredFormat;
            }
            else if (direction == StreamDirection.SendOnly)
            {
                this.InputFormat = this.PreferredFormat;
                this.OutputFormat = default(TFormat);
            }
            else if (direction == StreamDirection.SendReceive)
            {
                this.InputFormat = this.PreferredFormat;
                this.OutputFormat = this.PreferredFormat;
            }
            else if (direction == StreamDirection.Inactive)
            {
                this.InputFormat = default(TFormat);
                this.OutputFormat = default(TFormat);
            }
            else
            {
                this.InputFormat = this.PreferredFormat;
                this.OutputFormat = default(TFormat);
            }

            this.UpdateProperties(isRenegotiation, isOffer, isLocalDescription);

            // The remote canonical name is taken only from remote descriptions.
            if (!isLocalDescription)
            {
                ExtractCanonicalName(sdpMediaDescription, isLocalDescription);
            }

			return error;
		}

		// The same pair of protection parameters goes to each core transport that exists.
		internal void SetProtectionParameters(ProtectionParameters localProtectionParameters, ProtectionParameters remoteProtectionParameters)
		{
			var coreTransportRtp = this.CoreTransportRtp;
			if (coreTransportRtp != null)
			{
				coreTransportRtp.BundleTransport.SetProtectionParameters(localProtectionParameters, remoteProtectionParameters);
			}
			var coreTransportRtcp = this.CoreTransportRtcp;
			if (coreTransportRtcp != null)
			{
				coreTransportRtcp.BundleTransport.SetProtectionParameters(localProtectionParameters, remoteProtectionParameters);
			}
            var bundleCoreTransport = this.BundleCoreTransport;
            if (bundleCoreTransport != null)
            {
                bundleCoreTransport.BundleTransport.SetProtectionParameters(localProtectionParameters, remoteProtectionParameters);
            }
		}

		// Accepts a map attribute when its number is registered to a compatible format, or when
		// the local registry is empty. Otherwise a compatible local format is required. For a
		// local description that format takes the attribute's number; for a remote one it is added
		// to the remote registry, and the caller then adds the attribute's own format too. A null
		// format is rejected.
		private bool ValidateMapAttribute(TFormat mapAttributeFormat, bool isLocalDescription)
		{
			if (mapAttributeFormat != null)
			{
				var registeredPayloadType = mapAttributeFormat.RegisteredPayloadType;
				var registeredFormat = GetRegisteredFormat(registeredPayloadType);
				if (registeredFormat != null && registeredFormat.IsCompatible(mapAttributeFormat) && registeredFormat.RegisteredPayloadType == registeredPayloadType)
				{
					return true;
				}
				if (_LocalFormatRegistry.Count > 0)
				{
					var compatibleFormat = _LocalFormatRegistry.GetCompatible(mapAttributeFormat);
					if (compatibleFormat != null)
					{
						if (isLocalDescription)
						{
							compatibleFormat.RegisteredPayloadType = mapAttributeFormat.RegisteredPayloadType;
						}
						else
						{
							_RemoteFormatRegistry.Add(compatibleFormat);
						}
						return true;
					}
					return false;
				}
				return true;
			}
			return false;
		}

		// Walks the payload types in media-line order. For each number registered locally, it
		// records the equivalent format from the local-remote union; numbers that are unregistered
		// or have no match are skipped.
		private void SetNegotiatedFormats(Sdp.MediaDescription mediaDescription)
		{
			var payloadTypesList = mediaDescription.Media.FormatDescription;
			if (!string.IsNullOrEmpty(payloadTypesList))
			{
				var payloadTypes = Sdp.Rtp.Media.GetPayloadTypes(payloadTypesList);
				if (payloadTypes != null)
				{
					var unionFormats = ObtainLocalRemoteFormatsUnion();
					foreach (var type in payloadTypes)
					{
						var format = GetRegisteredFormat(type);
						if (format != null)
						{
							var equivalent = unionFormats.GetEquivalent(format);
							if (equivalent != null)
							{
								this.RtpParameters.SetNegotiatedFormat(type, equivalent);
							}
						}
					}
				}
			}
		}

        // Local SSRCs and RTP stream IDs are parallel arrays. Any missing array, a length mismatch
        // or an unknown SSRC yields null, and ProcessFrameSync treats null as a reason to stop
        // sending IDs.
        private string GetLocalRtpStreamId(long localSynchronizationSource)
        {
            var rtpParams = this.RtpParameters;
            if (rtpParams == null)
            {
                return null;
            }
            var synchronizationSources = rtpParams.LocalSynchronizationSources;
            if (synchronizationSources == null)
            {
                return null;
            }
            var rtpStreamIds = rtpParams.LocalRtpStreamIds;
            if (rtpStreamIds == null)
            {
                return null;
            }
            if (synchronizationSources.Length != rtpStreamIds.Length)
            {
                return null;
            }
            for (var i = 0; i < synchronizationSources.Length; i++)
            {
                if (synchronizationSources[i] == localSynchronizationSource)
                {
                    return rtpStreamIds[i];
                }
            }
            return null;
        }

		/// <summary>
		/// Returns the JSON representation of the sub-pipeline starting
		/// with the input.
		/// </summary>
		public string PipelineJsonFromInput
		{
			get
			{
				return "{ " + PipelineJsonBase + ", " + PipelineJsonInputs + " }";
			}
		}

		/// <summary>
		/// Returns the JSON representation of the sub-pipeline starting
		/// with the output.
		/// </summary>
		public string PipelineJsonFromOutput
		{
			get
			{
				return "{ " + PipelineJsonBase + ", " + PipelineJsonOutputs + " }";
			}
		}

		/// <summary>
		/// Returns the JSON representation of the full pipeline.
		/// </summary>
		public string PipelineJson
		{
			get
			{
				return "{ " + PipelineJsonBase + ", " + PipelineJsonInputs + ", " + PipelineJsonOutputs + " }";
			}
		}

		// The pipeline JSON is assembled by string concatenation, and only the ID, label, tag and
		// format names go through the serializer. Inputs are described from their output side and
		// outputs from their input side, recursing through each element.
		private string PipelineJsonBase
		{
			get
			{
				return PipelineJsonId + ", " + PipelineJsonLabel + ", " + PipelineJsonTag + ", " + PipelineJsonDisabled + ", " + PipelineJsonInput + ", " + PipelineJsonOutput;
			}
		}
		private string PipelineJsonId
		{
			get { return "\"id\": " + JsonSerializer.SerializeString(this.Id); }
		}
		private string PipelineJsonLabel
		{
			get { return "\"label\": " + JsonSerializer.SerializeString(this.Label); }
		}
		private string PipelineJsonTag
		{
			get { return "\"tag\": " + JsonSerializer.SerializeString(this.Tag); }
		}
		private string PipelineJsonInput
        {
			// A null format is written as the JSON literal null rather than as a string.
			get { return "\"inputFormat\": " + (this.InputFormat == null ? "null" : JsonSerializer.SerializeString(this.InputFormat.ToString())); }
        }
		private string PipelineJsonOutput
        {
			get { return "\"outputFormat\": " + (this.OutputFormat == null ? "null" : JsonSerializer.SerializeString(this.OutputFormat.ToString())); }
		}
		private string PipelineJsonDisabled
		{
			get { return "\"disabled\": " + (this.Disabled ? "true" : "false"); }
        }
		private string PipelineJsonInputs
		{
			get
			{
				var inputs = new List<string>();
				foreach (var input in this.Inputs)
				{
					inputs.Add(input.PipelineJsonFromOutput);
				}
				return "\"inputs\": [" + String.Join(", ", inputs.ToArray()) + "]";
			}
		}
		private string PipelineJsonOutputs
		{
			get
			{
				var outputs = new List<string>();
				foreach (var output in this.Outputs)
				{
					outputs.Add(output.PipelineJsonFromInput);
				}
				return "\"outputs\": [" + String.Join(", ", outputs.ToArray()) + "]";
			}
		}

        /// <summary>
        /// Gets or sets whether or not the stream is muted.
        /// </summary>
		public override bool InputMuted
        {
			// Reads true if any input is muted, so an empty input list reads as not muted. Setting
			// applies the value to every input.
			get { return GetInputSourceMuted(this.Inputs); }
			set { SetInputSourceMuted(this.Inputs, value); }
        }
        /// <summary>
        /// Gets or sets whether or not the stream is muted.
        /// </summary>
		public override bool OutputMuted
        {
			// Applies the same any-muted rule to the outputs.
			get { return GetOutputSinkMuted(this.Outputs); }
			set { SetOutputSinkMuted(this.Outputs, value); }
        }

        /// <summary>
        /// Gets input source muted according to the source elements.
        /// </summary>
        protected bool GetInputSourceMuted(TIOutput[] inputs)
        {
            foreach (var input in inputs)
            {
                if (GetInputSourceMuted(input))
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Sets input source muted according to the source elements.
        /// </summary>
        protected void SetInputSourceMuted(TIOutput[] inputs, bool value)
        {
            foreach (var input in inputs)
            {
                SetInputSourceMuted(input, value);
            }
        }

        /// <summary>
        /// Gets output sink muted according to the sink elements.
        /// </summary>
        protected bool GetOutputSinkMuted(TIInput[] outputs)
        {
            foreach (var output in outputs)
            {
                if (GetOutputSinkMuted(output))
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Sets output sink muted according to the sink elements.
        /// </summary>
        protected void SetOutputSinkMuted(TIInput[] outputs, bool value)
        {
            foreach (var output in outputs)
            {
                SetOutputSinkMuted(output, value);
            }
        }

		// An eight-bit CCM sequence number, advanced only by IncrementCcmSequenceNumber; 255 wraps
		// to 0.
		private int _FirSequenceNumber = 0;

		/// <summary>
		/// Increments the current sequence number used by CCM commands to request a new key frame.
		/// </summary>
		public void IncrementCcmSequenceNumber()
		{
			_FirSequenceNumber = (_FirSequenceNumber + 1) % 256;
		}

		/// <summary>
		/// Returns the current sequence number used by CCM commands to request a new key frame.
		/// </summary>
		public int GetCcmSequenceNumber()
		{
			return _FirSequenceNumber;
		}

		// Gathers stats for each sender and receiver of the transport when the direction allows
		// it. A sender or receiver is linked to an element only when its codec payload type maps
		// to a negotiated format and an element with that SSRC and format exists. Unmatched ones
		// are still reported, without track or source details. RTCP transport stats are added only
		// when a distinct RTCP transport exists.
		internal MediaStreamStats GetStats()
        {
            var mediaStreamStats = new MediaStreamStats
            {
                Id = this.Id,
                Timestamp = DateTime.UtcNow,
                Direction = this.Direction,
                Type = this.Type
            };

            var rtpTransport = this.RtpTransport;
            if (rtpTransport != null)
            {
                if ((this.Direction == StreamDirection.SendReceive || this.Direction == StreamDirection.SendOnly))
                {
                    var mediaSenderStatsSet = new List<MediaSenderStats>();
                    foreach (var rtpSender in rtpTransport.Senders)
                    {
                        var inputs = this.Inputs;
                        var mediaSenderStats = rtpSender.GetStats();
                        var codecStats = mediaSenderStats.Codec;
                        if (codecStats != null && codecStats.PayloadType != -1)
                        {
							var parameters = this.RtpParameters;
							if (parameters != null)
							{
								var format = parameters.GetNegotiatedFormat(codecStats.PayloadType);
								if (format != null)
								{
									var input = GetInput(inputs, rtpSender.LocalSynchronizationSource, format);
									if (input != null)
									{
                                        var localSynchronizationSource = rtpSender.LocalSynchronizationSource;
                                        var localRtpStreamId = rtpSender.LocalRtpStreamId;
                                        var localRepairedRtpStreamId = rtpSender.LocalRepairedRtpStreamId;
										var mediaTrackStats = new MediaTrackStats
										{
											Id = input.Id,
											Timestamp = DateTime.UtcNow,
                                            SynchronizationSources = localSynchronizationSource < 0 ? null : new long[] { localSynchronizationSource },
                                            RtpStreamIds = localRtpStreamId == null ? null : new string[] { localRtpStreamId },
                                            RepairedRtpStreamIds = localRepairedRtpStreamId == null ? null : new string[] { localRepairedRtpStreamId }
										};
										input.ProcessTrackStatsFromOutput(mediaTrackStats);
										mediaSenderStats.Track = mediaTrackStats;

										var mediaSourceStats = new MediaSourceStats();
										input.ProcessSourceStatsFromOutput(mediaSourceStats);
										mediaSenderStats.Source = mediaSourceStats;
									}
								}
							}
                        }
                        mediaSenderStatsSet.Add(mediaSenderStats);
                    }
                    mediaStreamStats.Senders = mediaSenderStatsSet.ToArray();
                }

                if ((this.Direction == StreamDirection.SendReceive || this.Direction == StreamDirection.ReceiveOnly))
                {
                    var outputs = this.Outputs;
                    var mediaReceiverStatsSet = new List<MediaReceiverStats>();
                    foreach (var rtpReceiver in rtpTransport.Receivers)
                    {
                        var mediaReceiverStats = rtpReceiver.GetStats();
                        var codecStats = mediaReceiverStats.Codec;
                        if (codecStats != null && codecStats.PayloadType != -1)
                        {
							var parameters = this.RtpParameters;
							if (parameters != null)
							{
								var format = parameters.GetNegotiatedFormat(codecStats.PayloadType);
								if (format != null)
								{
									var output = GetOutput(outputs, rtpReceiver.RemoteSynchronizationSource, format);
									if (output != null)
									{
                                        var remoteSynchronizationSource = rtpReceiver.RemoteSynchronizationSource;
                                        var remoteRtpStreamId = rtpReceiver.RemoteRtpStreamId;
                                        var remoteRepairedRtpStreamId = rtpReceiver.RemoteRepairedRtpStreamId;
										var mediaTrackStats = new MediaTrackStats
										{
											Id = output.Id,
											Timestamp = DateTime.UtcNow,
                                            SynchronizationSources = remoteSynchronizationSource < 0 ? null : new long[] { remoteSynchronizationSource },
                                            RtpStreamIds = remoteRtpStreamId == null ? null : new string[] { remoteRtpStreamId },
                                            RepairedRtpStreamIds = remoteRepairedRtpStreamId == null ? null : new string[] { remoteRepairedRtpStreamId }
										};
										output.ProcessTrackStatsFromInput(mediaTrackStats);
										mediaReceiverStats.Track = mediaTrackStats;

										var mediaSinkStats = new MediaSinkStats();
										output.ProcessSinkStatsFromInput(mediaSinkStats);
										mediaReceiverStats.Sink = mediaSinkStats;
									}
								}
							}
                        }
                        mediaReceiverStatsSet.Add(mediaReceiverStats);
                    }
                    mediaStreamStats.Receivers = mediaReceiverStatsSet.ToArray();
                }
            }

            var coreTransport = this.CoreTransportRtp;
			if (coreTransport != null)
            {
                mediaStreamStats.Transport = coreTransport.GetStats();
                var coreTransportRtcp = this.CoreTransportRtcp;
                if (coreTransportRtcp != null && coreTransportRtcp != coreTransport)
                {
                    mediaStreamStats.Transport.RtcpTransport = coreTransportRtcp.GetStats();
                }
            }

            return mediaStreamStats;
        }

		// The four stats hooks have empty bodies, so the stream adds nothing to the stats objects
		// passed to it as an element.
		public void ProcessTrackStatsFromInput(MediaTrackStats trackStats)
		{
		}

		public void ProcessTrackStatsFromOutput(MediaTrackStats trackStats)
		{
		}

		public void ProcessSinkStatsFromInput(MediaSinkStats sinkStats)
		{
		}

		public void ProcessSourceStatsFromOutput(MediaSourceStats sourceStats)
		{
		}

		// The stream has no SSRC of its own, so both element-level SSRCs read -1, and assigning
		// the input SSRC is ignored. The plural properties below collect the elements' SSRCs
		// instead.
		public long OutputSynchronizationSource
		{
			get { return -1; }
		}

		public long InputSynchronizationSource
		{
			get { return -1; }
			set { }
		}

        // Distinct SSRCs the outputs are bound to, leaving out -1 (unbound), in first-seen order.
        public long[] OutputSynchronizationSources
        {
			get
			{
				var uniqueSynchronizationSources = new List<long>();
				foreach (var input in this.Outputs)
				{
					var synchronizationSource = input.InputSynchronizationSource;
					if (synchronizationSource != -1 && EquivalentLongExists(synchronizationSource, uniqueSynchronizationSources) == false)
					{
						uniqueSynchronizationSources.Add(synchronizationSource);
					}
				}
				return Utility.ToLongArray(uniqueSynchronizationSources);
			}
		}

		// Distinct SSRCs of the inputs, leaving out -1. ProcessFrameSync sets up encoding
		// monitoring for each one.
		public long[] InputSynchronizationSources
		{
			get
			{
				var uniqueSynchronizationSources = new List<long>();
				foreach (var input in this.Inputs)
				{
					var synchronizationSource = input.OutputSynchronizationSource;
					if (synchronizationSource != -1 && EquivalentLongExists(synchronizationSource, uniqueSynchronizationSources) == false)
					{
						uniqueSynchronizationSources.Add(synchronizationSource);
					}
				}
				return Utility.ToLongArray(uniqueSynchronizationSources);
			}
		}

		public string InputRtpStreamId
		{
			get { return null; }
            set { }
		}

		// Input is deactivated unless the stream sends, and output is deactivated unless it
		// receives. Unset counts as deactivated for both.
		public bool InputDeactivated
		{
			get
			{
				var direction = this.Direction;
                return (direction == StreamDirection.Unset || direction == StreamDirection.Inactive || direction == StreamDirection.ReceiveOnly);
			}
		}

		public bool OutputDeactivated
		{
			get
			{
				var direction = this.Direction;
				return (direction == StreamDirection.Unset || direction == StreamDirection.Inactive || direction == StreamDirection.SendOnly);
			}
		}

        public bool OverConstrained
        {
            get { return OverConstrainedInput || OverConstrainedOutput; }
        }

        public virtual bool OverConstrainedInput
        {
            get { return OverConstrainedInputBitrate; }
        }

        public virtual bool OverConstrainedOutput
        {
            get { return OverConstrainedOutputBitrate; }
        }

        public bool OverConstrainedBitrate
        {
            get { return OverConstrainedInputBitrate || OverConstrainedOutputBitrate; }
        }

        // The stream is over-constrained when ConstraintUtility judges its minimum and maximum
        // incompatible. Among this class's own getters, only MaxInputBitrate returns anything
        // other than -1.
        public bool OverConstrainedInputBitrate
        {
            get { return ConstraintUtility.OverConstrained(this.MinInputBitrate, this.MaxInputBitrate); }
        }

        public bool OverConstrainedOutputBitrate
        {
            get { return ConstraintUtility.OverConstrained(this.MinOutputBitrate, this.MaxOutputBitrate); }
        }

        public virtual int MinInputBitrate
        {
            get { return -1; }
        }

        // MaxInputBitrate is cached and recomputed at most once per interval (TicksPerSecond), or
        // on every read while it is -1.
        private long _LastMaxInputBitrateChangeTimestamp = -1;
        private long _MaxInputBitrateChangeInterval = Constants.TicksPerSecond;
	    private int _MaxInputBitrate = -1;
        
        // Combines the application limit (RemoteBandwidth) with the transport's upstream estimate
        // divided by 1000, taking the smaller positive value. It then raises the result to at
        // least the inputs' largest minimum output bitrate. Example: remote bandwidth 1000 and an
        // estimate of 600000 give 600, and with a minimum of 800 the result is 800. With no
        // positive limit the result is -1.
        public virtual int MaxInputBitrate
        {
			get
			{
				var now = ManagedStopwatch.GetTimestamp();
				if ((_MaxInputBitrate == -1) || (now - _LastMaxInputBitrateChangeTimestamp) > _MaxInputBitrateChangeInterval)
				{
                    var applicationLimit = this.RemoteBandwidth;
                    var connectionLimit = -1;
                    var rtpTransport = this.RtpTransport;
                    if (rtpTransport != null)
                    {
                        var estimatedUpstream = rtpTransport.EstimatedUpstreamBitrate;
                        if (estimatedUpstream > 0)
                        {
                            connectionLimit = (int)(estimatedUpstream / 1000);
                        }
                    }
                    if (applicationLimit > 0 && connectionLimit > 0)
                    {
                        _MaxInputBitrate = MathAssistant.Min(applicationLimit, connectionLimit);
                    }
                    else if (applicationLimit > 0)
                    {
                        _MaxInputBitrate = applicationLimit;
                    }
                    else if (connectionLimit > 0)
                    {
                        _MaxInputBitrate = connectionLimit;
                    }
                    else
                    {
                        _MaxInputBitrate = -1;
                    }
                    if (_MaxInputBitrate >= 0)
                    {
                        _MaxInputBitrate = MathAssistant.Max(_MaxInputBitrate, _MinOutputBitrate);
                    }
					_LastMaxInputBitrateChangeTimestamp = now;
				}
				return _MaxInputBitrate;
			}
        }

        public virtual int MinOutputBitrate
        {
            get { return -1; }
        }

        public virtual int MaxOutputBitrate
        {
            get { return -1; }
        }

        public virtual int TargetOutputBitrate
        {
            get { return -1; }
        }

        public virtual EncodingInfo MinInputEncoding
        {
            get { return null; }
        }

        public virtual EncodingInfo MaxInputEncoding
        {
            get { return null; }
        }

        public virtual EncodingInfo MinOutputEncoding
        {
            get { return null; }
        }

        public virtual EncodingInfo MaxOutputEncoding
        {
            get { return null; }
        }

        public virtual EncodingInfo TargetOutputEncoding
        {
            get { return null; }
        }

        // The encoding arrays skip null encodings and deduplicate by equivalence. The two
        // OutputMin/MaxInput arrays read the outputs, the other three read the inputs, and the
        // bitrate sums above add these up.
        public EncodingInfo[] OutputMinInputEncodings
        {
            get
            {
                var encodings = new List<EncodingInfo>();
                foreach (var input in this.Outputs)
                {
                    var encoding = input.MinInputEncoding;
                    if (encoding != null && !EquivalentEncodingExists(encoding, encodings))
                    {
                        encodings.Add(encoding);
                    }
                }
                return encodings.ToArray();
            }
        }

        public EncodingInfo[] OutputMaxInputEncodings
        {
            get
            {
                var encodings = new List<EncodingInfo>();
                foreach (var input in this.Outputs)
                {
                    var encoding = input.MaxInputEncoding;
                    if (encoding != null && !EquivalentEncodingExists(encoding, encodings))
                    {
                        encodings.Add(encoding);
                    }
                }
                return encodings.ToArray();
            }
        }

        public EncodingInfo[] InputMinOutputEncodings
        {
            get
            {
                var encodings = new List<EncodingInfo>();
                foreach (var input in this.Inputs)
                {
                    var encoding = input.MinOutputEncoding;
                    if (encoding != null && !EquivalentEncodingExists(encoding, encodings))
                    {
                        encodings.Add(encoding);
                    }
                }
                return encodings.ToArray();
            }
        }

        public EncodingInfo[] InputMaxOutputEncodings
        {
            get
            {
                var encodings = new List<EncodingInfo>();
                foreach (var input in this.Inputs)
                {
                    var encoding = input.MaxOutputEncoding;
                    if (encoding != null && !EquivalentEncodingExists(encoding, encodings))
                    {
                        encodings.Add(encoding);
                    }
                }
                return encodings.ToArray();
            }
        }

        public EncodingInfo[] InputTargetOutputEncodings
        {
            get
            {
                var encodings = new List<EncodingInfo>();
                foreach (var input in this.Inputs)
                {
                    var encoding = input.TargetOutputEncoding;
                    if (encoding != null && !EquivalentEncodingExists(encoding, encodings))
                    {
                        encodings.Add(encoding);
                    }
                }
                return encodings.ToArray();
            }
        }

		public long SystemDelay { get; protected set; }

		// Adds this stream's delay to that of the first output whose input format is compatible,
		// recursing down the pipeline. With no match, only the stream's own delay is returned.
		public long GetPipelineSystemDelay(TFormat outputFormat)
		{
			foreach (var output in this.Outputs)
			{
				var outputOutputFormat = output.InputFormat;
				if (outputOutputFormat != null && outputOutputFormat.IsCompatible(outputFormat))
				{
					return this.SystemDelay + output.GetPipelineSystemDelay(outputFormat);
				}
			}
			return this.SystemDelay;
		}

        public bool OutputSynchronizable { get; internal set; }

		// No transport info is reported at this level.
		public override TransportInfo TransportInfo
		{
			get { return null; }
		}

		public override TransportInfo ControlTransportInfo
		{
			get { return null; }
		}

		internal MediaHeaderExtensionPolicy AbsoluteSenderTimePolicy { get; set; }

		internal MediaHeaderExtensionPolicy SdesMidPolicy { get; set; }

        internal MediaHeaderExtensionPolicy SdesRtpStreamIdPolicy { get; set; }

        internal MediaHeaderExtensionPolicy SdesRepairedRtpStreamIdPolicy { get; set; }

        private StreamDirection _AbsoluteSenderTimeLocalDirection = StreamDirection.Unset;
        private StreamDirection _SdesMidLocalDirection = StreamDirection.Unset;
        private StreamDirection _SdesRepairedRtpStreamIdLocalDirection = StreamDirection.Unset;
        private StreamDirection _SdesRtpStreamIdLocalDirection = StreamDirection.Unset;

		public StreamDirection AbsoluteSenderTimeLocalDirection
		{
			get { return _AbsoluteSenderTimeLocalDirection; }
			internal set { _AbsoluteSenderTimeLocalDirection = value; }
		}

		public StreamDirection AbsoluteSenderTimeRemoteDirection
		{
			get { return _MediaStreamMediaDescriptionManager.AbsoluteSenderTimeRemoteDirection; }
		}

		public StreamDirection AbsoluteSenderTimeDirection
		{
			get { return _MediaStreamMediaDescriptionManager.AbsoluteSenderTimeDirection; }
		}

		internal StreamDirection SdesMidLocalDirection
        {
            get { return _SdesMidLocalDirection; }
            set { _SdesMidLocalDirection = value; }
        }

        internal StreamDirection SdesMidRemoteDirection
        {
			get { return _MediaStreamMediaDescriptionManager.SdesMidRemoteDirection; }
        }

        internal StreamDirection SdesMidDirection
        {
			get { return _MediaStreamMediaDescriptionManager.SdesMidDirection; }
        }

        internal StreamDirection SdesRepairedRtpStreamIdLocalDirection
        {
            get { return _SdesRepairedRtpStreamIdLocalDirection; }
            set { _SdesRepairedRtpStreamIdLocalDirection = value; }
        }

        // Returns -1 until a transport is assigned, logging a debug message on each such read.
        public long DefaultLocalSynchronizationSource
        {
            get 
            { 
                var rtpTransport = this.RtpTransport;
                if (rtpTransport != null)
                {
                    return rtpTransport.DefaultLocalSynchronizationSource;
                }
                _log.Debug("Attempted to access Stream.DefaultLocalSynchronizationSource, but RtpTransport has not yet been assigned to this stream. Access this value only after the local SDP offer or answer has been set for the Connection.");
                return -1;
            }
        }

        internal StreamDirection SdesRepairedRtpStreamIdRemoteDirection
        {
			get { return _MediaStreamMediaDescriptionManager.SdesRepairedRtpStreamIdRemoteDirection; }
        }

        internal StreamDirection SdesRepairedRtpStreamIdDirection
        {
			get { return _MediaStreamMediaDescriptionManager.SdesRepairedRtpStreamIdDirection; }
        }

        internal StreamDirection SdesRtpStreamIdLocalDirection
        {
            get { return _SdesRtpStreamIdLocalDirection; }
            set { _SdesRtpStreamIdLocalDirection = value; }
        }

        internal StreamDirection SdesRtpStreamIdRemoteDirection
        {
			get { return _MediaStreamMediaDescriptionManager.SdesRtpStreamIdRemoteDirection; }
        }

        internal StreamDirection SdesRtpStreamIdDirection
        {
			get { return _MediaStreamMediaDescriptionManager.SdesRtpStreamIdDirection; }
        }

		// Detaches the control-frame handler and the direction handler, destroys both element
		// collections, and destroys and releases the dispatch queue. Always returns true.
		public bool Destroy()
		{
			OnDirectionChange -= SetRtpTransportDirection;
			if (_RtpTransport != null)
			{
				_RtpTransport.OnSendControlFrames -= OnProcessControlFrames;
			}
			_Outputs.Destroy();
			_Inputs.Destroy();
			if (_DispatchQueue != null)
			{
				_DispatchQueue.Destroy();
				_DispatchQueue = null;
			}
			return true;
		}

		// When the stream becomes bundled, its RTP transport is repointed to the bundle core
		// transport's ICE transport. Unbundling changes nothing here.
		protected internal override void ProcessBundledStateChanged(bool bundled)
		{
			base.ProcessBundledStateChanged(bundled);
			var rtpTransport = this.RtpTransport;
			if (rtpTransport != null && bundled)
			{
				rtpTransport.RtpTransport = this.BundleCoreTransport.IceTransport;
			}
		}

		// Linear searches used to deduplicate small lists. Equivalence is decided by each item's
		// own IsEquivalent.
		private bool EquivalentFormatExists(FormatInfo needle, List<FormatInfo> haystack)
		{
			foreach (var format in haystack)
			{
				if (format.IsEquivalent(needle))
				{
					return true;
				}
			}
			return false;
		}

		private bool EquivalentEncodingExists(EncodingInfo needle, List<EncodingInfo> haystack)
		{
			foreach (var encoding in haystack)
			{
				if (encoding.IsEquivalent(needle))
				{
					return true;
				}
			}
			return false;
		}

		private bool EquivalentLongExists(long needle, List<long> haystack)
		{
			foreach (var value in haystack)
			{
				if (value == needle)
				{
					return true;
				}
			}
			return false;
		}
    }
}
