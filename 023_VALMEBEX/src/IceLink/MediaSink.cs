using System;

namespace VALMEBEX.IceLink {
	/// <summary>
	/// Media sink base.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public abstract class MediaSink<TIOutput, TIOutputCollection, TIInput, TSink, TFrame, TBuffer, TBufferCollection, TFormat> :
		MediaSinkBase,
		IMediaInput<TIOutput, TIInput, TFrame, TBuffer, TBufferCollection, TFormat>
		where TIOutput : class, IMediaOutput<TIOutput, TIInput, TFrame, TBuffer, TBufferCollection, TFormat>
		where TIOutputCollection : IMediaOutputCollection<TIOutput, TIInput, TFrame, TBuffer, TBufferCollection, TFormat, TIOutputCollection>
		where TIInput : class, IMediaInput<TIOutput, TIInput, TFrame, TBuffer, TBufferCollection, TFormat>
		where TSink : TIInput
		where TFrame : MediaFrame<TBuffer, TBufferCollection, TFormat, TFrame>
		where TBuffer : MediaBuffer<TFormat, TBuffer>
		where TBufferCollection : MediaBufferCollection<TBuffer, TBufferCollection, TFormat>
		where TFormat : MediaFormat<TFormat> {

		#region Fields

		/// <summary>
		/// One logger shared by all closed generic forms of this class.
		/// </summary>
		private static ILog _log = Log.GetLogger(typeof(MediaSink<,,,,,,,>));

		private ProcessFramePolicy _processPolicy;
		private IDispatchQueue<TFrame> _dispatchQueue;
		private bool _Disabled;
		private bool _Paused;
		/// <summary>
		/// -1 until the first frame with a buffer is processed.
		/// </summary>
		private long _FeedbackSynchronizationSource = -1;
		private SinkOutput _Output;
		private string _FeedbackRtpStreamId;
		private volatile bool _ProcessingFrame;
		private volatile bool _RaisingControlFrames;
		private volatile bool _ProcessingControlFrameResponses;
		private TIOutputCollection _Inputs;

		#endregion

		#region Properties

		/// <summary>
		/// The current media sink state.
		/// </summary>
		public MediaSinkState State {
			get { return _State; }
			private set {
				lock (_StateLock) {
					if (_State != value) {
						_State = value;
						if (OnStateChange != null) {
							// Raised while _StateLock is held, so handlers run before any other
							// thread can change the state. The cast relies on TSink being the
							// concrete type of this instance.
							OnStateChange((TSink)(object)this);
						}
					}
				}
			}
		}
		private MediaSinkState _State = MediaSinkState.Initialized;
		private object _StateLock = new object();

		/// <summary>
		/// The label.
		/// </summary>
		public abstract string Label { get; }

		#endregion

		#region Events

		/// <summary>
		/// Raised when the media sink state changes.
		/// </summary>
		public event Action1<TSink> OnStateChange;

		#endregion

		#region Constructors

		/// <summary>
		/// Creates a new instance of the media sink base class.
		/// </summary>
		public MediaSink()
			: base() {

			// initialize
			Initialize(default(TFormat));
		}

		/// <summary>
		/// Creates a new instance of the media sink base class.
		/// </summary>
		public MediaSink(TFormat inputFormat)
			: base() {

			// initialize
			Initialize(inputFormat);
		}

		#endregion

		#region Initialize

		/// <summary>
		/// Initializes this instance.
		/// </summary>
		private void Initialize(TFormat inputFormat) {

			// check license
			License.CheckKey();

			// init fields
			_processPolicy = ProcessFramePolicy.Synchronous;
			InputFormat = inputFormat;
			// The collection is created with this sink as its owner.
			_Inputs = CreateOutputCollection((TIInput)((IMediaInput<TIOutput, TIInput, TFrame, TBuffer, TBufferCollection, TFormat>)this));
		}

		/// <summary>
		/// Creates the collection that holds the inputs of this instance.
		/// </summary>
		/// <param name="input">The owning input.</param>
		protected abstract TIOutputCollection CreateOutputCollection(TIInput input);

		#endregion

		#region Destroy

		/// <summary>
		/// Destroys this instance.
		/// </summary>
		/// <returns>Returns true if the instance was successfully destroyed. If the
		/// instance was already destroyed, then returns true.</returns>
		/// <exception name="Exception">An exception is thrown if the instance
		/// is being destroyed on a different thread or if something unexpected
		/// happens while destroying the instance.</exception>
		public bool Destroy() {

			// change state
			MediaSinkState currentState;
			// State changes run under _StateLock, so only one caller can move the sink into
			// Destroying. A second caller either throws, while destruction is still in progress,
			// or returns true once it is done.
			lock (_StateLock) {
				// Lock is reentrant on the same thread, so the State setter, which also takes
				// _StateLock, does not deadlock here.
				switch (State) {
					case MediaSinkState.Destroying:
						throw new Exception("A media sink cannot be destroyed while it is being destroyed on a different thread.");
					case MediaSinkState.Destroyed:
						return true;
					default:
						// Remembered so a failed DoDestroy can put the sink back into its earlier
						// state.
						currentState = State;
						// Mark Destroying before waiting on the busy flags. New frames and control
						// frames are then rejected by their state checks, and the wait can end.
						State = MediaSinkState.Destroying;
						break;
				}
			}

			// begin destruction
			_log.Debug(string.Format("Media sink ({0}) is being destroyed.", Label));
			// Wait until any frame, raised control frames or control responses already in progress
			// finish, polling every 10 ms, so DoDestroy never runs while those paths still use the
			// sink. The flags are volatile so this loop sees updates made on other threads.
			while (_ProcessingFrame || _RaisingControlFrames || _ProcessingControlFrameResponses) {
				ManagedThread.Sleep(10);
			}

			// attempt to destroy
			try {

				// do normal destruction
				DoDestroy();

				// mark destroyed
				lock (_StateLock) {
					// Set only after DoDestroy succeeds. Inputs and the dispatch queue are torn
					// down after this, and failures there are handled by the catch below.
					State = MediaSinkState.Destroyed;
				}

				// destroy resources
				_Inputs.Destroy();
				if (_dispatchQueue != null) {
					_dispatchQueue.Destroy();
					_dispatchQueue = null;
				}

				// success
				_log.Debug(string.Format("Media sink ({0}) has been destroyed.", Label));
				return true;
			}
			catch { 

				// failure
				lock (_StateLock) {
					// Restore the pre-destroy state, usually Initialized, so the sink keeps
					// working and Destroy can be retried.
					State = currentState;
				}
				_log.Debug(string.Format("Media sink ({0}) could not be destroyed.", Label));
				return false;
			}
		}
		
		/// <summary>
		/// Called when this instance is being destroyed.
		/// </summary>
		/// <exception name="Exception">An exception may be thrown by this method.
		/// If an exception is thrown, the destroy method will return false.</exception>
		protected abstract void DoDestroy();

		#endregion

		#region Frame Processing

		/// <summary>
		/// Raised before a frame is processed;
		/// </summary>
		public event Action1<TFrame> OnProcessFrame;

		/// <summary>
		/// Raised after a frame has been entirely processed.
		/// </summary>
		public event Action1<TFrame> OnProcessedFrame;

		/// <summary>
		/// Gets or sets the policy used when processing a frame.
		/// </summary>
		public ProcessFramePolicy ProcessFramePolicy {
			get { return _processPolicy; }
			set {
				// The dispatch queue is created once, the first time Asynchronous is chosen. It is
				// kept if the policy later goes back to Synchronous and is released only in
				// Destroy.
				if (value == ProcessFramePolicy.Asynchronous && _dispatchQueue == null) {
					_dispatchQueue = new DispatchQueue<TFrame>((frame) => {
						try {
							ProcessFrameSync(frame);
						}
						finally {
							// Balances the Keep done in ProcessFrame. The buffers are freed even
							// if processing throws, so every queued frame releases its hold on its
							// buffers exactly once.
							foreach (var buffer in frame.Buffers) {
								buffer.Free();
							}
						}
					});
				}
				_processPolicy = value;
			}
		}

		/// <summary>
		/// Processes a frame.
		/// </summary>
		/// <param name="frame">The frame to process.</param>
		/// <exception name="Exception">An exception may be thrown by this method.</exception>
		/// <returns>Returns true if the frame was processed, false if it could not be processed.</returns>
		public virtual bool ProcessFrame(TFrame frame) {
			if (ProcessFramePolicy == ProcessFramePolicy.Synchronous) {
				return ProcessFrameSync(frame);
			}
			else if (ProcessFramePolicy == ProcessFramePolicy.Asynchronous) {
				// Each buffer is retained before queuing, because the caller may release its own
				// reference once this returns. The queue callback frees these buffers after
				// processing.
				foreach (var buffer in frame.Buffers) {
					buffer.Keep();
				}
				_dispatchQueue.Enqueue(frame);
				// In asynchronous mode, true means only that the frame was queued, not that it was
				// processed.
				return true;
			}
			// Reached only for a policy value that is neither Synchronous nor Asynchronous.
			return false;
		}

		/// <summary>
		/// Processes a frame synchronously.
		/// </summary>
		/// <param name="frame">The frame to process.</param>
		/// <exception name="Exception">An exception may be thrown by this method.</exception>
		/// <returns>Returns true if the frame was processed, false if it could not be processed.</returns>
		private bool ProcessFrameSync(TFrame frame) {

			// validate
			if (_State == MediaSinkState.Initialized && !InputDeactivated) {

				// mark processing
				_ProcessingFrame = true;
				try {

					// ensure not unloading
					if (_State == MediaSinkState.Initialized && !InputDeactivated) {

						// update paused
						UpdatePaused();

						// get buffer
						TBuffer buffer = frame.GetBuffer(InputFormat);
						// A frame with no buffer for InputFormat is skipped, but the method still
						// returns true.
						if (buffer != null) {

							// ensure source id
							if (string.IsNullOrEmpty(buffer.SourceId)) {
								// Frames with no source id are stamped with this sink's Id, so
								// later stages can tell where they came from.
								buffer.SourceId = Id;
							}

							// apply user mute
							if (InputMuted) {
								// User mute alters the buffer in place, before the event handlers
								// and processing hooks see it.
								buffer.Mute();
							}

							// apply source ssrc
							if (InputSynchronizationSource != -1) {
								// -1 means unset. Only a configured value overrides the frame's
								// own source.
								frame.SynchronizationSource = InputSynchronizationSource;
							}

							// apply source rid
							if (InputRtpStreamId != null) {
								frame.RtpStreamId = InputRtpStreamId;
							}

							// save feedback ssrc and feedback rid
							_FeedbackSynchronizationSource = frame.SynchronizationSource;
							_FeedbackRtpStreamId = frame.RtpStreamId;

							// raise event
							if (OnProcessFrame != null) {
								OnProcessFrame(frame);
							}

							// OnProcessedFrame is raised in finally, so it fires even when a
							// processing hook throws. The exception then reaches the outer catch
							// and the method returns false.
							try {

								// pre-process frame
								DoPreProcessFrame(frame, buffer);

								// process frame
								DoProcessFrame(frame, buffer);

								// post-process frame
								DoPostProcessFrame(frame, buffer);
							}
							finally {

								// raise event
								if (OnProcessedFrame != null) {
									OnProcessedFrame(frame);
								}
							}
						}
					}
					// True once validation passed and no exception was thrown, even when no buffer
					// matched.
					return true;
				}
				catch (Exception ex) {

					// failure
					_log.Error(string.Format("Media sink ({0}) could not process frame.", Label), ex);
					if (OnProcessFrameException != null) {
						OnProcessFrameException(frame, ex);
					}
				}
				finally {

					// mark not processing
					_ProcessingFrame = false;
				}
			}
			// Also returned when the sink is not Initialized or is deactivated. In that case no
			// event is raised.
			return false;
		}

		/// <summary>
		/// Called before a frame is processed.
		/// </summary>
		/// <param name="frame">The frame.</param>
		/// <param name="inputBuffer">The input buffer for this sink's InputFormat.</param>
		/// <exception name="Exception">An exception may be thrown by this method.
		/// If an exception is thrown, the ProcessFrame method will return false.</exception>
		protected virtual void DoPreProcessFrame(TFrame frame, TBuffer inputBuffer) { }

		/// <summary>
		/// Called to process a frame.
		/// </summary>
		/// <param name="frame">The frame.</param>
		/// <param name="inputBuffer">The input buffer for this sink's InputFormat.</param>
		/// <exception name="Exception">An exception may be thrown by this method.
		/// If an exception is thrown, the ProcessFrame method will return false.</exception>
		protected abstract void DoProcessFrame(TFrame frame, TBuffer inputBuffer);

		/// <summary>
		/// Called after a frame is processed.
		/// </summary>
		/// <param name="frame">The frame.</param>
		/// <param name="inputBuffer">The input buffer for this sink's InputFormat.</param>
		/// <exception name="Exception">An exception may be thrown by this method.
		/// If an exception is thrown, the ProcessFrame method will return false.</exception>
		protected virtual void DoPostProcessFrame(TFrame frame, TBuffer inputBuffer) { }

		#endregion

		#region Control Frame Processing

		/// <summary>
		/// Raises a set of outgoing media control frames to be processed
		/// by outputs connected to this instance.
		/// </summary>
		/// <param name="controlFrame">The control frame to process.</param>
		protected void RaiseControlFrame(MediaControlFrame controlFrame) {
			// Wraps a single frame in a one-element array so that both entry points share one
			// path.
			RaiseControlFrames(new MediaControlFrame[] { controlFrame });
		}

		/// <summary>
		/// Raises a set of outgoing media control frames to be processed
		/// by outputs connected to this instance.
		/// </summary>
		/// <param name="controlFrames">The control frames to process.</param>
		protected void RaiseControlFrames(MediaControlFrame[] controlFrames) {

			// validate
			if (_State == MediaSinkState.Initialized) {

				// mark processing
				_RaisingControlFrames = true;
				try {

					// ensure not unloading
					if (_State == MediaSinkState.Initialized) {

						// update remote synchronization source
						foreach (var controlFrame in controlFrames) {

							// handle feedback
							if (controlFrame is FeedbackControlFrame) {

								// apply remote ssrc.
								FeedbackControlFrame fbcf = (FeedbackControlFrame)controlFrame;
								// Zero marks feedback with no media source filled in. It is given
								// the last synchronization source seen on an incoming frame. That
								// value is -1 if no frame has been processed yet.
								if (fbcf.MediaSourceSynchronizationSource == 0) {
									fbcf.MediaSourceSynchronizationSource = _FeedbackSynchronizationSource;
								}
							}
						}

						// raise event
						if (OnRaiseControlFrames != null) {
							OnRaiseControlFrames(controlFrames);
						}

						// give to inputs
						foreach (TIOutput input in Inputs) {
							// Disabled inputs are skipped and do not receive control frames.
							if (!input.Disabled) {
								input.ProcessControlFrames(controlFrames);
							}
						}
					}
					return;
				}
				catch (Exception ex) {

					// failure
					_log.Error(string.Format("Media sink ({0}) could not raise control frames.", Label), ex);
				}
				finally {

					// mark done processing
					_RaisingControlFrames = false;
				}
			}
		}

		/// <summary>
		/// Given a set of incoming media control frame responses,
		/// processes them.
		/// </summary>
		/// <param name="controlFrameResponses">The control frame responses.</param>
		public void ProcessControlFrameResponses(MediaControlFrame[] controlFrameResponses) {

			// validate
			if (_State == MediaSinkState.Initialized) {

				// mark processing
				_ProcessingControlFrameResponses = true;
				try {

					// ensure not unloading
					if (_State == MediaSinkState.Initialized) {

						// raise event
						if (OnProcessControlFrameResponses != null) {
							OnProcessControlFrameResponses(controlFrameResponses);
						}

						// process locally
						DoProcessControlFrameResponses(controlFrameResponses);
					}
					return;
				}
				catch (Exception ex) {

					// failure
					_log.Error(string.Format("Media sink ({0}) could not process control frame responses.", Label), ex);
				}
				finally {

					// mark not processing
					_ProcessingControlFrameResponses = false;
				}
			}
		}

		/// <summary>
		/// Raised before a set of outgoing media control frames are processed
		/// by outputs connected to this instance.
		/// </summary>
		public event Action1<MediaControlFrame[]> OnRaiseControlFrames;

		/// <summary>
		/// Raised before a set of incoming media control frame responses are processed.
		/// </summary>
		public event Action1<MediaControlFrame[]> OnProcessControlFrameResponses;

		/// <summary>
		/// Called to process a set of incoming media control frame responses.
		/// </summary>
		/// <param name="controlFrameResponses">The control frame responses to process.</param>
		/// <exception name="Exception">An exception may be thrown by this method.
		/// If an exception is thrown, the ProcessControlFrameResponses method
		/// will terminate without processing any more control frames.</exception>
		protected virtual void DoProcessControlFrameResponses(MediaControlFrame[] controlFrameResponses) { }

		#endregion

		#region Process Exceptions

		/// <summary>
		/// Raised when something unexpected happens while processing a frame.
		/// </summary>
		public event Action2<TFrame, Exception> OnProcessFrameException;

		#endregion

		#region Inputs/Outputs

		/// <summary>
		/// Gets the input format for this instance.
		/// </summary>
		public TFormat InputFormat { get; private set; }

		/// <summary>
		/// Gets or sets whether this instance is deactivated.
		/// </summary>
		public bool Deactivated {
			get { return InputDeactivated; }
			set { InputDeactivated = value; }
		}

		/// <summary>
		/// Gets or sets a value indicating whether or not this instance is disabled.
		/// </summary>
		public virtual bool Disabled {
			// Reading Disabled recomputes it from InputDeactivated and may raise OnDisabledChange
			// from inside the getter.
			get { return UpdateDisabled(); }
			set {
				// Setting Disabled still takes effect by forwarding to Deactivated. Only a warning
				// is logged.
				_log.Warn("Setting the value of MediaSink.Disabled is deprecated. Set the value of MediaSink.Deactivated instead.");
				Deactivated = value;
			}
		}

		/// <summary>
		/// Update the backing field for Disabled.
		/// </summary>
		protected bool UpdateDisabled() {

			// get disabled
			bool newDisabled = true;
			if (!InputDeactivated) {
				newDisabled = false;
			}

			// check state change
			if (_Disabled != newDisabled) {
				_Disabled = newDisabled;
				RaiseDisabledChange();
			}
			return newDisabled;
		}

		/// <summary>
		/// Raised when [disabled change].
		/// </summary>
		public event Action0 OnDisabledChange;

		/// <summary>
		/// Raise disabled changes event.
		/// </summary>
		protected void RaiseDisabledChange() {
			if (OnDisabledChange != null) {
				OnDisabledChange();
			}
		}

		/// <summary>
		/// Gets whether or not this instance is paused.
		/// </summary>
		public virtual bool Paused {
			// Reading Paused recomputes it from the inputs and may raise OnPausedChange from
			// inside the getter.
			get { return UpdatePaused(); }
		}

		/// <summary>
		/// Update the backing field for Paused
		/// </summary>
		private bool UpdatePaused() {

			// get paused
			bool newPaused = true;
			foreach (var input in Inputs) {
				if (!input.Paused) {
					newPaused = false;
					break;
				}
			}

			// check state change
			if (_Paused != newPaused) {
				_Paused = newPaused;
				RaisePausedChange();
			}
			return newPaused;
		}

		/// <summary>
		/// Raised when [paused change].
		/// </summary>
		public event Action0 OnPausedChange;

		/// <summary>
		/// Raise paused changed event.
		/// </summary>
		protected void RaisePausedChange() {
			if (OnPausedChange != null) {
				OnPausedChange();
			}
		}

		/// <summary>
		/// Indicates whether or not this media sink is persistent.
		/// </summary>
		public bool Persistent { get; set; }

		/// <summary>
		/// Gets or sets whether or not this input is muted.
		/// </summary>
		public bool Muted {
			get { return InputMuted; }
			set { InputMuted = value; }
		}

		/// <summary>
		/// Gets or sets the output device that this media sink should
		/// use to present media.
		/// </summary>
		public virtual SinkOutput Output {
			get { return _Output; }
			set { _Output = value; }
		}

		/// <summary>
		/// Gets the available output devices that this media sink can use
		/// to present media.
		/// </summary>
		public virtual Future<SinkOutput[]> GetOutputs() {
			var promise = new Promise<SinkOutput[]>();
			// Base sinks expose no output devices and return an already-resolved empty list.
			promise.Resolve(new SinkOutput[0]);
			return promise;
		}

		/// <summary>
		/// Changes the current <see cref="Output"/> value, while gracefully falling
		/// back if the new <see cref="SinkOutput"/> is not currently available.
		/// </summary>
		/// <param name="output">The desired output device that this media sink
		/// should use to present media.</param>
		public virtual Future<object> ChangeOutput(SinkOutput output) {
			return DoChangeOutput(new Promise<object>(), output);
		}
		private Future<object> DoChangeOutput(Promise<object> promise, SinkOutput output) {
			// Either way the promise is resolved on a dispatched thread, never synchronously
			// inside this call. The output is assigned on that thread too.
			if (output == _Output) {
				ManagedThread.Dispatch(() => {
					promise.Resolve(null);
				});
			}
			else {
				ManagedThread.Dispatch(() => {
					_Output = output;
					promise.Resolve(null);
				});
			}
			return promise;
		}

		#endregion

		#region Input/Output Management

		/// <summary>
		/// Gets or sets the input source for this media sink.
		/// </summary>
		/// <remarks>
		/// This property is a shortcut for setting the inputs collection to a single
		/// value when only one is allowed.
		/// </remarks>
		public TIOutput Input {
			get { return _Inputs.Value; }
			set {
				// Replaces all inputs. If AddInput throws for the new value, the sink is left with
				// no inputs.
				RemoveInputs();
				AddInput(value);
			}
		}

		/// <summary>
		/// Gets or sets the input source(s) for this media sink.
		/// </summary>
		public TIOutput[] Inputs {
			get { return _Inputs.Values; }
			set {
				// Replaces all inputs. A throwing entry stops the adding partway, so the earlier
				// entries stay added.
				RemoveInputs();
				AddInputs(value);
			}
		}

		/// <summary>
		/// Determines whether a given input is in the listing.
		/// </summary>
		/// <param name="input">The input.</param>
		public bool HasInput(TIOutput input) {
			foreach (var iChk in Inputs) {
				if (iChk == input) {
					return true;
				}
			}
			return false;
		}

		/// <summary>
		/// Adds the specified input to the list of input sources.
		/// </summary>
		/// <param name="input">The input.</param>
		public void AddInput(TIOutput input) {
			if (input == null) {
				throw new Exception(string.Format("Cannot add null input to {0}.", Label));
			}

			// validate
			ValidateInput(input);

			// add
			if (_Inputs.Add(input)) {

				// handle paused
				((IMediaOutput<TIOutput, TIInput, TFrame, TBuffer, TBufferCollection, TFormat>)input).OnPausedChange += InputPausedChanged;
				// Adding an unpaused input may turn the sink from paused to unpaused.
				UpdatePaused();
			}
		}

		/// <summary>
		/// Adds the specified set of inputs to the list of input sources.
		/// </summary>
		/// <param name="inputs">The input.</param>
		public void AddInputs(TIOutput[] inputs) {
			if (inputs == null) {
				throw new Exception(string.Format("Cannot add null inputs to {0}.", Label));
			}
			foreach (var input in inputs) {
				AddInput(input);
			}
		}

		/// <summary>
		/// Removes the specified input from the list of input sources.
		/// </summary>
		/// <param name="input">The input.</param>
		public bool RemoveInput(TIOutput input) {
			if (input == null) {
				throw new Exception(string.Format("Cannot remove null input from {0}.", Label));
			}

			// remove
			if (_Inputs.Remove(input)) {

				// handle paused
				((IMediaOutput<TIOutput, TIInput, TFrame, TBuffer, TBufferCollection, TFormat>)input).OnPausedChange -= InputPausedChanged;
				UpdatePaused();
				return true;
			}
			return false;
		}

		/// <summary>
		/// Removes the specified set of inputs from list of input sources.
		/// </summary>
		/// <param name="inputs">The input.</param>
		public void RemoveInputs(TIOutput[] inputs) {
			if (inputs == null) {
				throw new Exception(string.Format("Cannot remove null inputs from {0}.", Label));
			}
			foreach (var input in inputs) {
				RemoveInput(input);
			}
		}

		/// <summary>
		/// Removes all current sources.
		/// </summary>
		public void RemoveInputs() {
			// Inputs returns the collection's values array, which is walked while items are
			// removed from the collection.
			RemoveInputs(Inputs);
		}

		/// <summary>
		/// Validates an input.
		/// </summary>
		/// <param name="input">The input.</param>
		private void ValidateInput(TIOutput input) {

			// check binary first
			if (!(input is Stream)) {

				// set input format if null
				if (InputFormat == null) {
					InputFormat = input.OutputFormat.Clone();
				}

				// check format
				if (!input.OutputFormat.IsCompatible(InputFormat)) {
					// Thrown before the input is added, so an incompatible input never joins the
					// collection or gets the pause handler.
					throw new Exception("Output format [" + input.OutputFormat.ToString() + "] of input (" + input.Label + ") is not compatible with input format [" + InputFormat.ToString() + "] of self (" + Label + ").");
				}
			}
		}

		/// <summary>
		/// Called by the Input PausedChanged event.
		/// </summary>
		private void InputPausedChanged() {
			UpdatePaused();
		}

		#endregion

		#region SDP Processing

		/// <summary>
		/// Processes an SDP media description from an input for this sink.
		/// </summary>
		/// <param name="mediaDescription">The SDP media description.</param>
		/// <param name="isOffer">Whether or not the SDP is an offer.</param>
		/// <param name="isLocalDescription">
		/// Whether or not the SDP is the local description. If it is, the local
		/// SDP should contain information that should be sent to the other party.
		/// If it is not, the local SDP should contain information that should
		/// have been received from the other party.
		/// </param>
		/// <exception name="Exception">An exception may be thrown by this method.</exception>
		public Error ProcessSdpMediaDescriptionFromInput(VALMEBEX.IceLink.Sdp.MediaDescription mediaDescription, bool isOffer, bool isLocalDescription) {

			// return immediately
			return DoProcessSdpMediaDescription(mediaDescription, isOffer, isLocalDescription);
		}

		/// <summary>
		/// Called to process an SDP media description from an input for this sink.
		/// </summary>
		/// <param name="mediaDescription">The SDP media description.</param>
		/// <param name="isOffer">Whether or not the SDP is an offer.</param>
		/// <param name="isLocalDescription">
		/// Whether or not the SDP is the local description. If it is, the local
		/// SDP should contain information that should be sent to the other party.
		/// If it is not, the local SDP should contain information that should
		/// have been received from the other party.
		/// </param>
		/// <exception name="Exception">An exception may be thrown by this method.</exception>
		protected virtual Error DoProcessSdpMediaDescription(VALMEBEX.IceLink.Sdp.MediaDescription mediaDescription, bool isOffer, bool isLocalDescription) {
			return null;
		}

		#endregion

		#region Monitoring

		/// <summary>
		/// Gets pipeline JSON.
		/// </summary>
		public string PipelineJsonFromInput {
			// The view from an input leaves out the inputs array, which avoids recursion when an
			// output embeds this sink's JSON.
			get { return "{ " + PipelineJsonBase + " }"; }
		}

		/// <summary>
		/// Gets pipeline JSON.
		/// </summary>
		public string PipelineJson {
			// The full view nests each input's PipelineJsonFromOutput. The result looks like {
			// "id": ..., "label": ..., "tag": ..., "disabled": ..., "inputFormat": ..., "inputs":
			// [...] }.
			get { return "{ " + PipelineJsonBase + ", " + PipelineJsonInputs + " }"; }
		}

		private string PipelineJsonBase {
			get { return PipelineJsonId + ", " + PipelineJsonLabel + ", " + PipelineJsonTag + ", " + PipelineJsonDisabled + ", " + PipelineJsonInput; }
		}

		private string PipelineJsonId {
			get { return "\"id\": " + JsonSerializer.SerializeString(Id); }
		}

		private string PipelineJsonLabel {
			get { return "\"label\": " + JsonSerializer.SerializeString(Label); }
		}

		private string PipelineJsonTag {
			get { return "\"tag\": " + JsonSerializer.SerializeString(Tag); }
		}

		private string PipelineJsonInput {
			// A null format is written as the JSON literal null rather than as a string.
			get { return "\"inputFormat\": " + (InputFormat == null ? "null" : JsonSerializer.SerializeString(InputFormat.ToString())); }
		}

		private string PipelineJsonDisabled {
			get { return "\"disabled\": " + (Disabled ? "true" : "false"); }
		}

		private string PipelineJsonInputs {
			get {
				var lines = new System.Collections.Generic.List<string>();
				foreach (var input in Inputs) {
					lines.Add(input.PipelineJsonFromOutput);
				}
				return "\"inputs\": [" + string.Join(", ", lines.ToArray()) + "]";
			}
		}

		/// <summary>
		/// Increments a CCM sequence number that should be included in
		/// a data set custom message.
		/// </summary>
		public void IncrementCcmSequenceNumber() {
			// Uses the single Input shortcut. With no input, the call does nothing.
			var input = Input;
			if (input != null) {
				input.IncrementCcmSequenceNumber();
			}
		}

		/// <summary>
		/// Gets a CCM sequence number that should be included in a data set
		/// custom message.
		/// </summary>
		public int GetCcmSequenceNumber() {
			var input = Input;
			if (input != null) {
				return input.GetCcmSequenceNumber();
			}
			// 0 is returned when no input is connected.
			return 0;
		}

		/// <summary>
		/// Processes <see cref="MediaTrackStats"/> from an input.
		/// </summary>
		/// <param name="trackStats">The track stats.</param>
		public void ProcessTrackStatsFromInput(MediaTrackStats trackStats) {
			// Mute is reported only while the sink is not disabled. A mute already set upstream is
			// kept either way.
			trackStats.Muted = trackStats.Muted || (!Disabled && InputMuted);
			DoProcessTrackStatsFromInput(trackStats);
		}

		/// <summary>
		/// Called to process <see cref="MediaTrackStats"/> from an input.
		/// </summary>
		/// <param name="trackStats">The track stats.</param>
		protected virtual void DoProcessTrackStatsFromInput(MediaTrackStats trackStats) { }

		/// <summary>
		/// Processes <see cref="MediaSinkStats"/> from an input.
		/// </summary>
		/// <param name="sinkStats">The sink stats.</param>
		public void ProcessSinkStatsFromInput(MediaSinkStats sinkStats) {
			sinkStats.Id = Id;
			sinkStats.Tag = Tag;
			sinkStats.Label = Label;
			// Same rule as for track stats: an existing mute is kept, and this sink's mute counts
			// only while it is not disabled.
			sinkStats.Muted = sinkStats.Muted || (!Disabled && InputMuted);
			SinkOutput output = Output;
			if (output != null) {
				sinkStats.OutputId = output.Id;
				sinkStats.OutputName = output.Name;
			}
			TFormat inputFormat = InputFormat;
			if (inputFormat != null) {
				sinkStats.InputFormat = inputFormat.Info;
			}
			DoProcessSinkStatsFromInput(sinkStats);
		}

		/// <summary>
		/// Called to process <see cref="MediaSinkStats"/> from an input.
		/// </summary>
		/// <param name="sinkStats">The sink stats.</param>
		protected virtual void DoProcessSinkStatsFromInput(MediaSinkStats sinkStats) { }

		#endregion

		#region Input Encoding Info

		/// <summary>
		/// Gets or sets the unique synchrnoization source from the remote participant from whom 
		/// this instance should receive <see cref="MediaFrame"/> objects.
		/// </summary>
		/// <remarks>This property should be used with care and has special rules.
		/// By default, this property is -1. If it is set to some other value, then 
		/// this instance will <i>only</i> receive <see cref="MediaFrame"/> objects
		/// with synchrnoization source that matches this value. You can use it to handle
		/// simulcast scenarios. For example, you might have two different <see cref="RemoteTrack"/>
		/// objects, both of which are audio and both of which send different quality audio.
		/// You can then create two instances of <see cref="RemoteAudioSink"/> and connect
		/// them both to the same <see cref="RemoteAudioTrack"/>, then set different
		/// synchronization sources on each sink. As long as the sync sources match the 
		/// correct participants, you'll get the right audio at the right quality in either
		/// case. Each <see cref="MediaFrame"/> object, has a sync source, If a sink
		/// has a sync source set, then it will only process media frames that match
		/// that sync source. You can use this for simulcast in very sophisticated
		/// scenarios. The source rid is another mechanism for identifying simulcast
		/// streams which can be used as an alternative to this property.</remarks>
		public long InputSynchronizationSource {
			get { return _InputSynchronizationSource; }
			set { _InputSynchronizationSource = value; }
		}
		/// <summary>
		/// -1 means no synchronization source is forced onto incoming frames.
		/// </summary>
		private long _InputSynchronizationSource = -1;

		/// <summary>
		/// Gets or sets a source RID to associate with outgoing media frames.
		/// </summary>
		/// <remarks>This property can only be used when sending <see cref="MediaFrame"/>
		/// objects and should be used with care and has special rules. By default,
		/// it's null. If it is set to some other value, then this instance will
		/// set the source RID <i>only</i> on media frames being raised. You can use
		/// it to handle simulcast scenarios. For example, you might have two different
		/// <see cref="Track"/> objects, both of which are audio and both of which
		/// send different quality audio. You can then create two instances of
		/// <see cref="AudioStream"/> and then set different source RID's on each
		/// stream. As long as the participants are setup to receive the correct
		/// source RID's, they'll get the right quality in each case. Each
		/// <see cref="MediaFrame"/> object has a
		/// source RID. If a stream has a source RID set, then it will <i>only</i> set that
		/// source RID on outgoing <see cref="MediaFrame"/> objects. You can use this
		/// for simulcast in very sophisticated scenarios. The synchronization
		/// source is another mechanism for identifying simulcast streams which can
		/// be used as an alternative to this property.</remarks>
		public string InputRtpStreamId {
			get { return _InputRtpStreamId; }
			set { _InputRtpStreamId = value; }
		}
		private string _InputRtpStreamId = null;

		/// <summary>
		/// Gets or sets whether this instance is deactivated.
		/// </summary>
		/// <remarks>This property can only be used when sending <see cref="MediaFrame"/>
		/// objects. By default, this instance is not deactivated. If it is deactivated,
		/// it will not produce media. This property
		/// corresponds to whether or not this sink, or the sink encoding with this
		/// sink's <see cref="InputSynchronizationSource"/> and/or <see cref="InputRtpStreamId"/>,
		/// should be active or not.</remarks>
		public bool InputDeactivated {
			get { return _InputDeactivated; }
			set {
				_InputDeactivated = value;
				// Every set re-evaluates Disabled, so OnDisabledChange fires when deactivation
				// changes.
				UpdateDisabled();
			}
		}
		private bool _InputDeactivated = false;

		/// <summary>
		/// Gets or sets whether or not the input of this instance is muted.
		/// </summary>
		public bool InputMuted { get; set; }

		/// <summary>
		/// (Read Only) Gets whether the internal encoding combination that this sink
		/// is utilizing is over-constrained due to negotiation and allocation.
		/// Simulcast causes multiple encoding combinations to exist. 
		/// </summary>
		public virtual bool OverConstrained {
			get { return OverConstrainedInput; }
		}

		/// <summary>
		/// (Read Only) Gets whether the internal input encoding that this sink
		/// is utilizing is over-constrained due to negotiation and allocation.
		/// </summary>
		public virtual bool OverConstrainedInput {
			get { return OverConstrainedInputBitrate; }
		}

		/// <summary>
		/// (Read Only) Gets whether the internal encoding combination that this sink
		/// is utilizing is over-constrained due to negotiation and allocation.
		/// Simulcast causes multiple encoding combinations to exist. 
		/// </summary>		
		public virtual bool OverConstrainedBitrate {
			get { return OverConstrainedInputBitrate; }
		}

		/// <summary>
		/// (Read Only) Gets whether the internal input encoding that this sink
		/// is utilizing is over-constrained due to bitrate negotiation and allocation.
		/// </summary>
		public bool OverConstrainedInputBitrate {
			// Both bounds default to -1. How they are judged, including the unset value, is
			// decided by ConstraintUtility.
			get { return ConstraintUtility.OverConstrained(MinInputBitrate, MaxInputBitrate); }
		}

		/// <summary>
		/// Gets or sets the minimum allowed input bitrate.
		/// </summary>
		/// <remarks>This gets or sets the minimum input bitrate that is coming from the
		/// remote participant of this <see cref="MediaSink"/>. It is typically controlled 
		/// by a combination of negotiation and allocation.</remarks>
		public virtual int MinInputBitrate {
			get { return _MinInputBitrate; }
			protected set { _MinInputBitrate = value; }
		}
		private int _MinInputBitrate = -1;

		/// <summary>
		/// Gets or sets the maximum allowed input bitrate.
		/// </summary>
		/// <remarks>This gets or sets the maximum input bitrate that is coming from the
		/// remote participant of this <see cref="MediaSink"/>. It is typically controlled 
		/// by a combination of negotiation and allocation.</remarks>
		public virtual int MaxInputBitrate {
			get { return _MaxInputBitrate; }
			protected set { _MaxInputBitrate = value; }
		}
		private int _MaxInputBitrate = -1;

		/// <summary>
		/// Gets the configured encoding state for the minimum allowed input bitrate.
		/// </summary>
		public virtual EncodingInfo MinInputEncoding {
			get {
				return new EncodingInfo() {
					RtpStreamId = this.InputRtpStreamId,
					SynchronizationSource = this.InputSynchronizationSource,
					Deactivated = this.InputDeactivated,
					Bitrate = this.MinInputBitrate
				};
			}
			protected set {
				// Null resets deactivation and the minimum bitrate, but keeps the RID and
				// synchronization source already set.
				if (value == null) {
					InputDeactivated = false;
					MinInputBitrate = -1;
				}
				else {

					// only set if null
					if (InputRtpStreamId == null) {
						InputRtpStreamId = value.RtpStreamId;
					}

					// only set if less than 0
					if (InputSynchronizationSource < 0) {
						InputSynchronizationSource = value.SynchronizationSource;
					}

					// Assigned through the property, so Disabled is re-evaluated and its event may
					// fire.
					InputDeactivated = value.Deactivated;
					MinInputBitrate = value.Bitrate;
				}
			}
		}

		/// <summary>
		/// Gets the configured encoding state for the maximum allowed input bitrate.
		/// </summary>
		public virtual EncodingInfo MaxInputEncoding {
			get {
				return new EncodingInfo() {
					RtpStreamId = this.InputRtpStreamId,
					SynchronizationSource = this.InputSynchronizationSource,
					Deactivated = this.InputDeactivated,
					Bitrate = this.MaxInputBitrate
				};
			}
			protected set {
				// Null resets deactivation and the maximum bitrate, but keeps the RID and
				// synchronization source already set.
				if (value == null) {
					InputDeactivated = false;
					MaxInputBitrate = -1;
				}
				else {

					// only set if null
					if (InputRtpStreamId == null) {
						InputRtpStreamId = value.RtpStreamId;
					}

					// only set if less than 0
					if (InputSynchronizationSource < 0) {
						InputSynchronizationSource = value.SynchronizationSource;
					}

					InputDeactivated = value.Deactivated;
					MaxInputBitrate = value.Bitrate;
				}
			}
		}

		#endregion

		#region System Delay

		/// <summary>
		/// Gets the system delay (in milliseconds) for this instance. This number represents
		/// the latency between this instance being given a frame and the frame appearing somewhere.
		/// </summary>
		public long SystemDelay { get; protected set; }

		/// <summary>
		/// Gets the pipeline system delay (in milliseconds) for this instance. This number represents
		/// the latency between this instance being given a frame and the frame appearing somewhere.
		/// </summary>
		public long GetPipelineSystemDelay(TFormat outputFormat) {
			// The sink is the end of the pipeline, so its own delay is the whole pipeline delay
			// and outputFormat is not consulted.
			return SystemDelay;
		}

		#endregion

		#region ToString

		/// <summary>
		/// Gets the value as a string.
		/// </summary>
		public override string ToString() {
			// Uses InputFormat.Name, so it expects a format to have been set, either at
			// construction or from the first non-stream input.
			return string.Format("{0} ({1})", Label, InputFormat.Name);
		}

		#endregion
	}
}
