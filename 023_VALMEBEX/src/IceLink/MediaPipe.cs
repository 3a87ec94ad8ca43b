using System;
using System.Text;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Linq;
using VALMEBEX.IceLink.Diagnostics;
using VALMEBEX.IceLink.Sdp;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// A pluggable pipeline component that can be inserted into a media pipeline
    /// and can process <see cref="MediaFrame{TBuffer, TBufferCollection, TFormat, TFrame}"/>s into one or more outputs.
    /// </summary>
    [ComVisible(true)]
    public abstract class MediaPipe<TIOutput, TIOutputCollection, TIInput, TIInputCollection, TPipe, TFrame, TBuffer, TBufferCollection, TFormat> : 
        Dynamic,
        IMediaOutput<TIOutput, TIInput, TFrame, TBuffer, TBufferCollection, TFormat>,
        IOutput<TIOutput, TIInput, TFrame, TBuffer, TBufferCollection, TFormat>,
        IElement,
        IMediaElement,
        IMediaInput<TIOutput, TIInput, TFrame, TBuffer, TBufferCollection, TFormat>,
        IInput<TIOutput, TIInput, TFrame, TBuffer, TBufferCollection, TFormat>
        where TIOutput : class, IMediaOutput<TIOutput, TIInput, TFrame, TBuffer, TBufferCollection, TFormat>
        where TIOutputCollection : IMediaOutputCollection<TIOutput, TIInput, TFrame, TBuffer, TBufferCollection, TFormat, TIOutputCollection>
        where TIInput : class, IMediaInput<TIOutput, TIInput, TFrame, TBuffer, TBufferCollection, TFormat>
        where TIInputCollection : IMediaInputCollection<TIOutput, TIInput, TFrame, TBuffer, TBufferCollection, TFormat, TIInputCollection>
        where TPipe : TIInput
        where TFrame : MediaFrame<TBuffer, TBufferCollection, TFormat, TFrame>
        where TBuffer : MediaBuffer<TFormat, TBuffer>
        where TBufferCollection : MediaBufferCollection<TBuffer, TBufferCollection, TFormat>
        where TFormat : MediaFormat<TFormat>
    {
		#region Fields

        private static ILog _log = Log.GetLogger(typeof(MediaSource<,,,,,,,>));

        /// <summary>
        /// The id is generated per instance and is used as the default SourceId for buffers this
        /// pipe touches.
        /// </summary>
        private string _Id = Utility.GenerateId();
        private ProcessFramePolicy _processPolicy;
        private IDispatchQueue<TFrame> _dispatchQueue = null;
        private DurationTimer _diagnosticTimer = null;
        /// <summary>
        /// The pipe starts out disabled, so the first evaluation that finds a usable output raises
        /// OnDisabledChange.
        /// </summary>
        private bool _Disabled = true;
        private bool _Paused = false;
        /// <summary>
        /// The value -1 means no frame has been seen yet. It is updated on every processed frame.
        /// </summary>
        private long _FeedbackSynchronizationSource = -1;
        private string _FeedbackRtpStreamId;
        private MediaPipeState _State = MediaPipeState.Initialized;
        private object _StateLock = new object();
        /// <summary>
        /// The value -1 marks the base timestamps as not yet captured. They are set once, by the
        /// first frame raised with differing clock rates.
        /// </summary>
        private long _BaseTimestamp = -1;
        private long _BaseRtpTimestamp = -1;

        /// <summary>
        /// Gets a name for this pipe.
        /// </summary>
        public abstract string Label { get; }

		#endregion

		#region ProcessFramePolicy

        /// <summary>
        /// The thread model for processing a frame.
        /// </summary>
        public ProcessFramePolicy ProcessFramePolicy
        {
            get
            {
                return _processPolicy;
            }
            set
            {
                // The dispatch queue is created only the first time Asynchronous is chosen. It is
                // kept if the policy later goes back to Synchronous, and it is destroyed only in
                // Destroy.
                if (value == ProcessFramePolicy.Asynchronous && _dispatchQueue == null)
                {
                    _dispatchQueue = new DispatchQueue<TFrame>((frame) =>
                    {
                        try
                        {
                            ProcessFrameSync(frame);
                        }
                        finally
                        {
                            // Each buffer is freed after queued processing, even when processing
                            // throws. This balances the Keep taken in ProcessFrame before the
                            // frame was queued.
                            foreach (TBuffer buffer in frame.Buffers)
                            {
                                buffer.Free();
                            }
                        }
                    });
                }
                _processPolicy = value;
            }
        }

        #endregion

        #region Identity

        /// <summary>
        /// The unique identifier for this media pipe.
        /// </summary>
        public string Id { get { return _Id; } }

        /// <summary>
        /// An optional external identifier.
        /// </summary>
        public string ExternalId { get; set; }

        /// <summary>
        /// Indicates whether this media pipe is currently deactivated on both edges.
        /// </summary>
        public bool Deactivated
        {
            get
            {
                // True only when both edges are deactivated. One deactivated edge is enough to
                // disable the pipe, but not enough to count as deactivated.
                return InputDeactivated && OutputDeactivated;
            }
            // Setting both edges calls UpdateDisabled twice. OnDisabledChange can fire between the
            // two assignments.
            set
            {
                InputDeactivated = value;
                OutputDeactivated = value;
            }
        }

        /// <summary>
        /// The disabled state. Traffic does not flow through a disabled pipe.
        /// </summary>
        public virtual bool Disabled
        {
            get
            {
                return UpdateDisabled();
            }
        }

        /// <summary>
        /// Recomputes the disabled state and raises OnDisabledChange only when the value flips.
        /// Reading Disabled therefore has a side effect and can fire the event. The pipe is enabled
        /// only when neither edge is deactivated and either the output format is injected or at
        /// least one output can take its frames. With no outputs and no injected format, it is
        /// disabled.
        /// </summary>
        private bool UpdateDisabled()
        {
            bool disabled = true;
            if (!InputDeactivated && !OutputDeactivated)
            {
                bool isOutputFormatInjected = OutputFormat.IsInjected;
                if (isOutputFormatInjected)
                {
                    disabled = false;
                }
                else
                {
                    foreach (TIInput output in Outputs)
                    {
                        // The first output that can take frames is enough to enable the pipe.
                        bool outputCanProcessFrame = OutputCanProcessFrame(output);
                        if (outputCanProcessFrame)
                        {
                            disabled = false;
                            break;
                        }
                    }
                }
            }
            if (_Disabled != disabled)
            {
                _Disabled = disabled;
                RaiseDisabledChange();
            }
            return disabled;
        }

        /// <summary>
        /// Returns whether a specific output can process frames from this pipe.
        /// </summary>
        /// <param name="output">The output.</param>
        /// <returns>Whether or not it can.</returns>
        protected virtual bool OutputCanProcessFrame(TIInput output)
        {
            // Bitrate constraints use -1 for unconstrained. An output is rejected when the two
            // ranges cannot overlap. For example, if the output needs at least 500 and this pipe
            // gives at most 300, it is rejected; if either side is -1, that check passes.
            if (output.Disabled)
            {
                return false;
            }

            TFormat outputFormat = OutputFormat;
            TFormat inputFormat = output.InputFormat;

            // Check format.
            if (inputFormat == null || !inputFormat.IsCompatible(outputFormat))
            {
                return false;
            }

            // Check constraints.
            int fromMaxBitrate = MaxOutputBitrate;
            int toMinBitrate = output.MinInputBitrate;
            if (toMinBitrate != -1 && fromMaxBitrate != -1 && toMinBitrate > fromMaxBitrate)
            {
                return false;
            }
            int fromMinBitrate = MinOutputBitrate;
            int toMaxBitrate = output.MaxInputBitrate;
            if (toMaxBitrate != -1 && fromMinBitrate != -1 && toMaxBitrate < fromMinBitrate)
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Invoke <see cref="OnDisabledChange" />.
        /// </summary>
        protected void RaiseDisabledChange()
        {
            var onDisabledChange = OnDisabledChange;
            if (onDisabledChange != null)
            {
                onDisabledChange();
            }
        }

        /// <summary>
        /// The paused state, derived from the inputs.
        /// </summary>
        public virtual bool Paused
        {
            get
            {
                return UpdatePaused();
            }
        }

        /// <summary>
        /// Recomputes the paused state from the inputs and raises OnPausedChange only when it
        /// changes. With no inputs the result is true. ProcessFrameSync calls this on every frame
        /// so that changes made upstream are pushed along even without an event.
        /// </summary>
        private bool UpdatePaused()
        {
            bool paused = true;
            foreach (TIOutput input in Inputs)
            {
                if (!input.Paused)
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
        /// Invoke <see cref="OnPausedChange" />.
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
        /// Whether the media pipe is persistent.
        /// </summary>
        public bool Persistent { get; set; }

        /// <summary>
        /// The SSRC used for raised frames. Maps to <see cref="OutputSynchronizationSource" />.
        /// </summary>
        public long SynchronizationSource { get { return OutputSynchronizationSource; } set { OutputSynchronizationSource = value; } }

		#endregion

		#region Events
		
        /// <summary>
        /// Raised when a frame is ready to be processed.
        /// Pipe implementations MUST implement <see cref="DoProcessFrame(TFrame, TBuffer)" />
        /// to handle actual processing.
        /// </summary>
        public event Action1<TFrame> OnProcessFrame;

        /// <summary>
        /// Raised after a frame has been processed.
        /// </summary>
        public event Action1<TFrame> OnProcessedFrame;

        /// <summary>
        /// Raised after a frame has been processed
        /// and needs to be raised.
        /// </summary>
        public event Action1<TFrame> OnRaiseFrame;

        /// <summary>
        /// Raised after a frame has been raised.
        /// </summary>
        public event Action1<TFrame> OnRaisedFrame;

        /// <summary>
        /// Raised when a <see cref="MediaControlFrame" /> is ready to be processed.
        /// <see cref="DoProcessControlFrames" /> can be overridden to perform
        /// custom processing.
        /// </summary>
        public event Action1<MediaControlFrame[]> OnProcessControlFrames;

        /// <summary>
        /// Raised after a <see cref="MediaControlFrame" /> has been processed
        /// and needs to be raised.
        /// </summary>
        public event Action1<MediaControlFrame[]> OnRaiseControlFrames;

        /// <summary>
        /// Raised when a <see cref="MediaControlFrame" /> has been raised via the Output
        /// and is ready to be processed.
        /// <see cref="DoProcessControlFrameResponses" /> can be overridden to perform
        /// custom processing
        /// </summary>
        public event Action1<MediaControlFrame[]> OnProcessControlFrameResponses;

        /// <summary>
        /// Raised after a <see cref="MediaControlFrame" /> has been processed
        /// and needs to be raised via the Output.
        /// </summary>
        public event Action1<MediaControlFrame[]> OnRaiseControlFrameResponses;

        /// <summary>
        /// Raised when <see cref="Disabled" /> changes.
        /// </summary>
        public event Action0 OnDisabledChange;

        /// <summary>
        /// Raised when <see cref="Paused" /> changes.
        /// </summary>
        public event Action0 OnPausedChange;

        /// <summary>
        /// Raised when the media pipe could not process a frame.
        /// </summary>
        public event Action2<TFrame, Exception> OnProcessFrameException;

        #endregion

		#region MediaInput

        /// <summary>
        /// The input format.
        /// </summary>
        public TFormat InputFormat { get; private set; }

        /// <summary>
        /// The output format.
        /// </summary>
        public TFormat OutputFormat { get; private set; }

        /// <summary>
        /// Whether the media pipe's output is muted.
        /// </summary>
        public bool Muted
        {
            get
            {
                return OutputMuted;
            }
            set
            {
                OutputMuted = value;
            }
        }

        /// <summary>
        /// An optional, application-defined tag.
        /// </summary>
        public string Tag { get; set; }

		#endregion

        /// <summary>
        /// When overridden in a derived class, creates the necessary
        /// inputs collection object wrapper.
        /// </summary>
        /// <param name="output">The output.</param>
        protected abstract TIInputCollection CreateInputCollection(TIOutput output);

        /// <summary>
        /// When overridden in a derived class, creates the necessary
        /// output collection object wrapper.
        /// </summary>
        /// <param name="input">The input.</param>
        protected abstract TIOutputCollection CreateOutputCollection(TIInput input);

        /// <summary>
        /// Required. When overriden in a derived class,
        /// provides a pipe implementor with an opportunity
        /// to release expensive unmanaged resources.
        /// </summary>
        protected abstract void DoDestroy();

        /// <summary>
        /// When overridden in the derived class, creates a frame
        /// from a buffer according to the output format.
        /// </summary>
        /// <param name="buffer">The buffer.</param>
        protected abstract TFrame CreateFrame(TBuffer buffer);

        /// <summary>
        /// Required. Performs custom processing on
        /// <paramref name="frame" />, the upper-level frame containing one or
        /// more buffers from streams up the pipeline, and <paramref name="inputBuffer" />,
        /// the lower-level buffer from the immediate input pipe.
        /// </summary>
        protected abstract void DoProcessFrame(TFrame frame, TBuffer inputBuffer);

        /// <summary>
        /// Creates a media pipe with an output format only.
        /// </summary>
        /// <param name="outputFormat">The output format.</param>
        public MediaPipe(TFormat outputFormat)
        {
            Initialize(default(TFormat), outputFormat);
        }

        /// <summary>
        /// Creates a media pipe with an input and an output format.
        /// </summary>
        /// <param name="inputFormat">The input format.</param>
        /// <param name="outputFormat">The output format.</param>
        public MediaPipe(TFormat inputFormat, TFormat outputFormat)
        {
            Initialize(inputFormat, outputFormat);
        }

        /// <summary>
        /// Initialize private state in the MediaPipe.
        /// </summary>
        private void Initialize(TFormat inputFormat, TFormat outputFormat)
        {
            // Initialize runs from the base constructor. The abstract and virtual members it calls
            // (CreateInputCollection, CreateOutputCollection, AllowDiagnosticTimer, Label) run
            // before the derived constructor body, so they must not rely on state that the body
            // sets.
            License.CheckKey();
            
            _processPolicy = ProcessFramePolicy.Synchronous;
            InputFormat = inputFormat;
            OutputFormat = outputFormat;
            // Both casts require the concrete pipe to implement TIOutput and TIInput. Otherwise
            // construction throws InvalidCastException. _Outputs is created around this pipe as an
            // output side and _Inputs as an input side.
            _Outputs = CreateInputCollection((TIOutput)(object)this);
            _Inputs = CreateOutputCollection((TIInput)(object)this);

            // The timer name includes both format names, or "null", so diagnostics can tell pipes
            // with the same label apart.
            if (AllowDiagnosticTimer)
                _diagnosticTimer = Timers.GetDurationTimer(string.Format("{0} ({1}, {2})", Label, InputFormat != null ? InputFormat.Name : "null", OutputFormat != null ? OutputFormat.Name : "null"));
        }

        /// <summary>
        /// Whether a diagnostic timer should be allocated for this media pipe.
        /// </summary>
        protected virtual bool AllowDiagnosticTimer
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// The state of this pipe.
        /// </summary>
        public MediaPipeState State
        {
            get
            {
                return _State;
            }
            private set
            {
                lock (_StateLock)
                {
                    if (_State != value)
                    {
                        _State = value;
                        var onStateChange = OnStateChange;
                        if (onStateChange != null)
                        {
                            onStateChange((TPipe)(object)this);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Raised when the media pipe's state change.
        /// </summary>
        public event Action1<TPipe> OnStateChange;

        /// <summary>
        /// Destroys the media pipe.
        /// </summary>
        public bool Destroy()
        {
            // Destroying a pipe that is already destroyed returns true. A concurrent Destroy
            // throws. Any other state moves to Destroying under the lock, so only one caller goes
            // on to tear down.
            MediaPipeState oldState;
            lock (_StateLock)
            {
                switch (State)
                {
                    case MediaPipeState.Destroying:
                        throw new Exception("A media pipe cannot be destroyed while it is being destroyed on a different thread.");
                    case MediaPipeState.Destroyed:
                        return true;
                    case MediaPipeState.Initialized:
                    default:
                        oldState = State;
                        State = MediaPipeState.Destroying;
                        break;
                }
            }

            _log.Debug(string.Format("Media pipe ({0}) is being destroyed.", Label));

            // This spins in 10 ms steps until no process or raise call is in flight. Calls that
            // start after this point see Destroying and return early, so the wait ends once
            // current calls finish. If Destroy is called from inside one of those calls on the
            // same thread, that call's flag never clears.
            while (_ProcessingFrame ||
                _ProcessingControlFrames ||
                _ProcessingControlFrameResponses ||
                _RaisingFrame ||
                _RaisingControlFrames ||
                _RaisingControlFrameResponses)
            {
                ManagedThread.Sleep(10);
            }

            try
            {
                // Derived resources are released first, while the collections and links still
                // exist.
                DoDestroy();

                if (_diagnosticTimer != null)
                {
                    _diagnosticTimer.Destroy();
                    _diagnosticTimer = null;
                }

                lock (_StateLock)
                {
                    // The state becomes Destroyed before the collections and the dispatch queue
                    // are torn down. A failure in that later teardown rolls the state back to its
                    // old value.
                    State = MediaPipeState.Destroyed;
                }

                _Inputs.Destroy();
                _Outputs.Destroy();

                if (_dispatchQueue != null)
                {
                    _dispatchQueue.Destroy();
                    _dispatchQueue = null;
                }

                _log.Debug(string.Format("Media pipe ({0}) has been destroyed.", Label));
                return true;
            }
            catch
            {
                // On any failure the state returns to its value before Destroy, so the caller can
                // retry. The exception is swallowed and reported only through the return value.
                lock (_StateLock)
                {
                    State = oldState;
                }

                _log.Debug(string.Format("Media pipe ({0}) could not be destroyed.", Label));
                return false;
            }
        }

		#region Process (Buffer)  
		private object _ProcessBufferPromisesLock = new object();
        private LinkedList<Pair<TFrame, Promise<TBuffer>>> _ProcessBufferPromises;

        /// <summary>
        /// Wraps a single buffer in a frame and pushes it through this pipe. The returned future
        /// resolves with the buffer this pipe raises for that frame, or is rejected if processing
        /// fails or the request is discarded. Validation failures reject the future; they are never
        /// thrown to the caller.
        /// </summary>
        public Future<TBuffer> ProcessBuffer(TBuffer buffer)
        {
            Promise<TBuffer> promise = new Promise<TBuffer>();
            try
            {
                if (buffer == null)
                {
                    throw new Exception("Cannot process null buffer.");
                }
                else if (buffer.Format == null)
                {
                    throw new Exception("Cannot process buffer with null format.");
                }

                // The first call sets up promise tracking. If no input format is set yet, it
                // adopts the buffer's format. It also hooks OnRaiseFrame once, so every raised
                // frame settles its pending promise from then on.
                if (_ProcessBufferPromises == null)
                {
                    if (InputFormat == null)
                    {
                        InputFormat = buffer.Format;
                    }
                    _ProcessBufferPromises = new LinkedList<Pair<TFrame, Promise<TBuffer>>>();
                    OnRaiseFrame += (f) =>
                    {
                        // Keep is taken on the raised buffer before it is handed to the promise,
                        // so the caller gets a buffer that stays valid after the pipe finishes
                        // with it.
                        ProcessBufferPromise(f, f.LastBuffer.Keep(), null);
                    };
                }

                // This runs after the lazy setup above, so on the first call the buffer is always
                // compatible with the format it just set.
                if (!buffer.Format.IsCompatible(InputFormat))
                {
                    throw new Exception(string.Format("Buffer input format '{0}' is not compatible with input format '{1}'.", buffer.Format.FullName, InputFormat.FullName));
                }

                TFrame frame = CreateFrame(buffer);
                // The frame is registered before ProcessFrame runs. A synchronous pipe can raise
                // inside ProcessFrame, and the OnRaiseFrame handler must already find the entry.
                lock (_ProcessBufferPromisesLock)
                {
                    _ProcessBufferPromises.AddLast(new Pair<TFrame, Promise<TBuffer>>(frame, promise));
                }

                try
                {
                    ProcessFrame(frame);
                }
                catch (Exception ex)
                {
                    // A failure in processing settles only this frame's promise, passing no
                    // buffer. No other pending entries are touched.
                    ProcessBufferPromise(frame, null, ex);
                }
            }
            catch (Exception ex)
            {
                promise.Reject(ex);
            }
            return promise;
        }

        /// <summary>
        /// Settles the promise registered for this frame and removes its entry. When a buffer was
        /// raised, every other pending entry is also removed and rejected as discarded, because a
        /// pipe that raises one frame for several inputs leaves the older requests with no result.
        /// When only an exception is passed, other entries are left pending. Promises are settled
        /// outside the lock so their callbacks cannot re-enter while the list is locked.
        /// </summary>
        private void ProcessBufferPromise(TFrame frame, TBuffer buffer, Exception ex)
        {
            Promise<TBuffer> promise = null;
            List<Promise<TBuffer>> secondaryPromises = null;
            lock (_ProcessBufferPromisesLock)
            {
                LinkedListNode<Pair<TFrame, Promise<TBuffer>>> node = _ProcessBufferPromises.First;
                while (node != null)
                {
                    TFrame curFrame = node.Value.Item1;
                    Promise<TBuffer> curPromise = node.Value.Item2;
                    LinkedListNode<Pair<TFrame, Promise<TBuffer>>> nextNode = node.Next;

                    // Frames are matched by reference, so a pipe that raises a clone or a new
                    // frame leaves this entry unmatched. It then counts as a secondary entry and
                    // is rejected as discarded.
                    if (curFrame == frame)
                    {
                        promise = curPromise;
                        _ProcessBufferPromises.RemoveNode(node);
                    }
                    else if (buffer != null)
                    {
                        if (secondaryPromises == null)
                        {
                            secondaryPromises = new List<Promise<TBuffer>>();
                        }
                        secondaryPromises.Add(curPromise);
                        _ProcessBufferPromises.RemoveNode(node);
                    }
                    node = nextNode;
                }
            }
            if (secondaryPromises != null)
            {
                foreach (Promise<TBuffer> secondaryPromise in secondaryPromises)
                {
                    secondaryPromise.Reject(new Exception("Buffer was discarded."));
                }
            }
            if (promise != null)
            {
                if (buffer != null)
                {
                    promise.Resolve(buffer);
                }
                else
                {
                    promise.Reject(ex);
                }
            }
        }

		#endregion

		#region Process (Frame)

        /// <summary>
        /// Processes a frame to generate the output, depending on the chosen <see cref="ProcessFramePolicy" />.
        /// </summary>
        /// <param name="frame">The frame.</param>
        public virtual bool ProcessFrame(TFrame frame)
        {
            if (ProcessFramePolicy == ProcessFramePolicy.Synchronous)
            {
                return ProcessFrameSync(frame);
            }
            else if (ProcessFramePolicy == ProcessFramePolicy.Asynchronous)
            {
                // Buffers are kept before queuing because the caller may release them once this
                // returns. The matching Free happens in the dispatch queue callback.
                foreach (TBuffer buffer in frame.Buffers)
                    buffer.Keep();

                _dispatchQueue.Enqueue(frame);
                // In asynchronous mode this returns true once the frame is queued. The outcome of
                // processing is not reported to the caller.
                return true;
            }
            else
                return false;
        }

        private volatile bool _ProcessingFrame = false;

        /// <summary>
        /// Frames are ignored unless the pipe is Initialized and its input edge is active. In that
        /// case it returns false without calling any handlers.
        /// </summary>
        private bool ProcessFrameSync(TFrame frame)
        {
            if (_State == MediaPipeState.Initialized && !InputDeactivated)
            {
                try
                {
                    // The flag is set before the state is checked again. Destroy spins on this
                    // flag, so a frame either sees Destroying here or holds Destroy off until it
                    // finishes.
                    _ProcessingFrame = true;

                    // This repeats the check above to close the window where Destroy changed the
                    // state after the first check but before the flag was set.
                    if (_State == MediaPipeState.Initialized && !InputDeactivated)
                    {
                        // NOTE: Force pausing update propagation.

                        UpdatePaused();

                        // Get the buffer matching the input format.
                        TBuffer typedFrameBuffer = frame.GetBuffer(InputFormat);
                        // A frame that carries no buffer in this pipe's input format passes
                        // through with no processing and no events, yet still returns true.
                        if (typedFrameBuffer != null)
                        {
                            // Set buffer source id.
                            if (string.IsNullOrEmpty(typedFrameBuffer.SourceId))
                            {
                                typedFrameBuffer.SourceId = Id;
                            }

                            // Apply input muting.
                            if (InputMuted)
                            {
                                typedFrameBuffer.Mute();
                            }

                            // Change input SSRC.
                            if (InputSynchronizationSource != -1)
                            {
                                frame.SynchronizationSource = InputSynchronizationSource;
                            }

                            // Change input RTP Stream ID.
                            if (InputRtpStreamId != null)
                            {
                                frame.RtpStreamId = InputRtpStreamId;
                            }

                            // Track timestamp source.
                            _FeedbackSynchronizationSource = frame.SynchronizationSource;
                            _FeedbackRtpStreamId = frame.RtpStreamId;

                            // Raise the attached callback of first action.
                            var onProcessFrame = OnProcessFrame;
                            if (onProcessFrame != null)
                            {
                                onProcessFrame(frame);
                            }

                            try
                            {
                                // BeginSample pairs with EndSample in RaiseFrame, so the timer
                                // measures the time from processing start to raise. A pipe that
                                // never raises leaves the sample open.
                                if (_diagnosticTimer != null)
                                    _diagnosticTimer.BeginSample();

                                DoPreProcessFrame(frame, typedFrameBuffer);

                                // Perform the stream processing.
                                DoProcessFrame(frame, typedFrameBuffer);

                                DoPostProcessFrame(frame, typedFrameBuffer);
                            }
                            finally
                            {
                                // Raise the attached callback of first action.
                                var onProcessedFrame = OnProcessedFrame;
                                if (onProcessedFrame != null)
                                {
                                    onProcessedFrame(frame);
                                }
                            }
                        }
                    }
                    return true;
                }
                catch (Exception ex)
                {
                    _log.Error(string.Format("Media pipe ({0}) could not process frame.", Label), ex);

                    var onProcessFrameException = OnProcessFrameException;
                    if (onProcessFrameException != null)
                        onProcessFrameException(frame, ex);
                }
                finally
                {
                    _ProcessingFrame = false;
                }
            }
            return false;
        }

        /// <summary>
        /// Give an opportunity to perform work before processing a frame.
        /// </summary>
        /// <param name="frame">The frame.</param>
        protected virtual void DoPreProcessFrame(TFrame frame, TBuffer inputBuffer)
        {
        }

        /// <summary>
        /// give an opportunity to perform work after processing a frame.
        /// </summary>
        /// <param name="frame">The frame.</param>
        protected virtual void DoPostProcessFrame(TFrame frame, TBuffer inputBuffer)
        {
        }

        private volatile bool _RaisingFrame = false;

        /// <summary>
        /// Raises <paramref name="frame" /> onto affected output pipes via <see cref="Outputs" />.
        /// </summary>
        /// <remarks>
        /// Usually called in <see cref="DoProcessFrame(TFrame, TBuffer)" /> by inheritors
        /// when needing to raise a frame, but this is not required. Sometimes
        /// the pipe won't call <see cref="RaiseFrame" /> at all, such as when throttling.
        /// </remarks>
        /// <param name="frame">The frame.</param>
        protected virtual void RaiseFrame(TFrame frame)
        {
            // Raising is skipped once the pipe leaves Initialized or its output edge is
            // deactivated. As in ProcessFrameSync, the flag is set before a second check so
            // Destroy can wait for it.
            if (_State == MediaPipeState.Initialized && !OutputDeactivated)
            {
                if (_diagnosticTimer != null)
                    _diagnosticTimer.EndSample();

                try
                {
                    _RaisingFrame = true;

                    if (_State == MediaPipeState.Initialized && !OutputDeactivated)
                    {
                        // Mark the output frame as muted.
                        TBuffer buffer = frame.LastBuffer;
                        // Source id and output muting apply only to the last buffer, which is the
                        // one this pipe produced. Buffers from earlier stages are left alone.
                        if (buffer != null)
                        {
                            if (string.IsNullOrEmpty(buffer.SourceId))
                            {
                                buffer.SourceId = Id;
                            }
                            if (OutputMuted)
                            {
                                buffer.Mute();
                            }
                        }

                        // Apply SSRC.
                        if (OutputSynchronizationSource != -1)
                        {
                            frame.SynchronizationSource = OutputSynchronizationSource;
                        }

                        #region Convert Clock Rate

                        // Timestamps are rescaled only when the two formats have different clock
                        // rates. Both formats must be non-null here.
                        int inputClockRate = InputFormat.ClockRate;
                        int outputClockRate = OutputFormat.ClockRate;
                        if (inputClockRate != outputClockRate)
                        {
                            // The base timestamps are captured from the first frame raised with
                            // differing rates and never reset. Every later frame is rescaled
                            // against that same origin.
                            if (_BaseTimestamp == -1)
                            {
                                _BaseTimestamp = frame.Timestamp;
                            }
                            if (_BaseRtpTimestamp == -1)
                            {
                                _BaseRtpTimestamp = frame.RtpTimestamp;
                            }
                            frame.UpdateTimestamp(_BaseTimestamp, _BaseRtpTimestamp, inputClockRate, outputClockRate);
                        }

                        #endregion

                        // Raise the attached callback of first action.
                        var onRaiseFrame = OnRaiseFrame;
                        if (onRaiseFrame != null)
                        {
                            onRaiseFrame(frame);
                        }

                        // Send the frame to next consumers.
                        try
                        {
                            TIInput[] outputs = Outputs;
                            if (outputs.Length > 0)
                            {
                                // The outputs are filtered first, then counted. One remaining
                                // output gets the original frame; several get a clone each, so
                                // changes made by one output cannot reach another.
                                TFrame tframe = frame;

                                // Exclude affected tracks based on frame pruning rules.
                                for (int i = 0; i < outputs.Length; i++)
                                {
                                    TIInput output = outputs[i];

                                    TFormat outputFormat = OutputFormat;
                                    // An injected output format skips the compatibility check,
                                    // matching UpdateDisabled, which also treats injected formats
                                    // as always deliverable. Disabled outputs and a null output
                                    // format exclude the output.
                                    if (output.Disabled || outputFormat == null || (!outputFormat.IsInjected && !outputFormat.IsCompatible(output.InputFormat)))
                                    {
                                        // Excluded entries are set to null in this local array, so
                                        // the loops below skip them.
                                        outputs[i] = null;
                                        continue;
                                    }
                                }

                                // Count the affected outputs.
                                int affectedOutputCount = 0;
                                for (int i = 0; i < outputs.Length; i++)
                                {
                                    if (outputs[i] != null)
                                    {
                                        affectedOutputCount++;
                                    }
                                }

                                // Supply a clone of the frame to multiple tracks.
                                if (affectedOutputCount > 1)
                                {
                                    for (int i = 0; i < outputs.Length; i++)
                                    {
                                        TIInput output = outputs[i];
                                        if (output != null)
                                        {
                                            output.ProcessFrame(tframe.Clone());
                                        }
                                    }
                                }
                                // Only one output, so just supply the frame.
                                else if (affectedOutputCount == 1)
                                {
                                    for (int i = 0; i < outputs.Length; i++)
                                    {
                                        TIInput output = outputs[i];
                                        if (output != null)
                                        {
                                            output.ProcessFrame(frame);
                                        }
                                    }
                                }
                                // No affected outputs, so discard.
                                else if (Log.IsVerboseEnabled)
                                {
                                    if (outputs.Length > 0)
                                    {
                                        _log.Verbose("Discarding frame. All outputs disabled.");
                                    }
                                    else
                                    {
                                        _log.Verbose("Discarding frame. No outputs.");
                                    }
                                }
                            }
                        }
                        finally
                        {
                            // Raise the attached callback of first action.
                            var onRaisedFrame = OnRaisedFrame;
                            if (onRaisedFrame != null)
                            {
                                onRaisedFrame(frame);
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    _log.Error(string.Format("Media pipe ({0}) could not raise frame.", Label), ex);
                }
                finally
                {
                    _RaisingFrame = false;
                }
            }
        }

		#endregion

		#region Process (Control Frames)

        /// <summary>
        /// Raises <paramref name="controlFrame" /> onto affected input pipes via <see cref="Inputs" />.
        /// </summary>
        /// <param name="controlFrame">The control frame.</param>
        protected void RaiseControlFrame(MediaControlFrame controlFrame)
        {
            RaiseControlFrames(new MediaControlFrame[] { controlFrame });
        }

        private volatile bool _RaisingControlFrames = false;

        /// <summary>
        /// Raises <paramref name="controlFrames" /> onto affected input pipes via <see cref="Inputs" />.
        /// </summary>
        /// <param name="controlFrames">The control frames.</param>
        protected virtual void RaiseControlFrames(MediaControlFrame[] controlFrames)
        {
            if (_State == MediaPipeState.Initialized)
            {
                try
                {
                    _RaisingControlFrames = true;

                    if (_State == MediaPipeState.Initialized)
                    {
                        foreach (MediaControlFrame controlFrame in controlFrames)
                        {
                            // Feedback that names no media source (SSRC 0) is addressed to the
                            // SSRC of the last frame this pipe processed. That value is -1 if no
                            // frame has arrived yet.
                            if (controlFrame is FeedbackControlFrame)
                            {
                                FeedbackControlFrame feedback = (FeedbackControlFrame)controlFrame;
                                if (feedback.MediaSourceSynchronizationSource == 0)
                                {
                                    feedback.MediaSourceSynchronizationSource = _FeedbackSynchronizationSource;
                                }
                            }
                        }

                        // Raise the attached callback of first action.
                        var onRaiseControlFrames = OnRaiseControlFrames;
                        if (onRaiseControlFrames != null)
                            onRaiseControlFrames(controlFrames);

                        // Control frames travel upstream to every enabled input. The same array
                        // instance is shared, so changes one input makes are seen by the next.
                        foreach (TIOutput input in Inputs)
                        {
                            if (!input.Disabled)
                            {
                                input.ProcessControlFrames(controlFrames);
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    _log.Error(string.Format("Media pipe ({0}) could not raise control frames.", Label), ex);
                }
                finally
                {
                    _RaisingControlFrames = false;
                }
            }
        }

        private volatile bool _ProcessingControlFrames = false;

        /// <summary>
        /// Processes control frames which are usually incoming via <see cref="Output" />.
        /// </summary>
        /// <param name="controlFrames">The control frames.</param>
        public void ProcessControlFrames(MediaControlFrame[] controlFrames)
        {
            if (_State == MediaPipeState.Initialized)
            {
                try
                {
                    _ProcessingControlFrames = true;

                    if (_State == MediaPipeState.Initialized)
                    {
                        // Raise the attached callback of first action.
                        var onProcessControlFrames = OnProcessControlFrames;
                        if (onProcessControlFrames != null)
                            onProcessControlFrames(controlFrames);

                        // Process the control frames.
                        DoProcessControlFrames(controlFrames);
                    }
                }
                catch (Exception ex)
                {
                    _log.Error(string.Format("Media pipe ({0}) could not process control frames.", Label), ex);
                }
                finally
                {
                    _ProcessingControlFrames = false;
                }
            }
        }

        /// <summary>
        /// Performs processing of <paramref name="controlFrames" />.
        /// </summary>
        /// <param name="controlFrames">The control frames.</param>
        protected virtual void DoProcessControlFrames(MediaControlFrame[] controlFrames)
        {
            // By default control frames pass straight upstream. Overrides that consume a frame
            // must call RaiseControlFrames themselves for anything that should continue.
            RaiseControlFrames(controlFrames);
        }

        /// <summary>
        /// Sends <paramref name="controlFrameResponse" /> to <see cref="Outputs" />.
        /// </summary>
        /// <param name="controlFrameResponse">The control frame response.</param>
        protected void RaiseControlFrameResponse(MediaControlFrame controlFrameResponse)
        {
            RaiseControlFrameResponses(new MediaControlFrame[] { controlFrameResponse });
        }

        private volatile bool _RaisingControlFrameResponses = false;

        /// <summary>
        /// Sends <paramref name="controlFrameResponses" /> to <see cref="Outputs" />.
        /// </summary>
        /// <param name="controlFrameResponses">The control frame responses.</param>
        protected void RaiseControlFrameResponses(MediaControlFrame[] controlFrameResponses)
        {
            if (_State == MediaPipeState.Initialized)
            {
                try
                {
                    _RaisingControlFrameResponses = true;

                    if (_State == MediaPipeState.Initialized)
                    {
                        // Raise the attached callback of first action.
                        var onRaiseControlFrameResponses = OnRaiseControlFrameResponses;
                        if (onRaiseControlFrameResponses != null)
                            onRaiseControlFrameResponses(controlFrameResponses);

                        // Responses travel downstream to every enabled output, sharing one array
                        // as above.
                        foreach (TIInput output in Outputs)
                        {
                            if (!output.Disabled)
                            {
                                output.ProcessControlFrameResponses(controlFrameResponses);
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    _log.Error(string.Format("Media pipe ({0}) could not raise control frame responses.", Label), ex);
                }
                finally
                {
                    _RaisingControlFrameResponses = false;
                }
            }
        }

        private volatile bool _ProcessingControlFrameResponses = false;

        /// <summary>
        /// Processes control frame responses, usually incoming from 
        /// <see cref="Input" />.
        /// </summary>
        /// <param name="controlFrameResponses">The control frame responses.</param>
        public void ProcessControlFrameResponses(MediaControlFrame[] controlFrameResponses)
        {
            if (_State == MediaPipeState.Initialized)
            {
                try
                {
                    _ProcessingControlFrameResponses = true;

                    if (_State == MediaPipeState.Initialized)
                    {
                        // Raise the attached callback of first action.
                        var onProcessControlFrameResponses = OnProcessControlFrameResponses;
                        if (onProcessControlFrameResponses != null)
                            onProcessControlFrameResponses(controlFrameResponses);

                        // Process the control frames.
                        DoProcessControlFrameResponses(controlFrameResponses);
                    }
                }
                catch (Exception ex)
                {
                    _log.Error(string.Format("Media pipe ({0}) could not process control frame responses.", Label), ex);
                }
                finally
                {
                    _ProcessingControlFrameResponses = false;
                }
            }
        }

        /// <summary>
        /// Performs processing of <paramref name="controlFrameResponses" />.
        /// </summary>
        /// <param name="controlFrameResponses">The control frame responses.</param>
        protected virtual void DoProcessControlFrameResponses(MediaControlFrame[] controlFrameResponses)
        {
            // By default responses pass straight downstream. Overrides decide what continues.
            RaiseControlFrameResponses(controlFrameResponses);
        }

		#endregion

		#region Output

        private TIOutputCollection _Inputs;

		#region Output

        /// <summary>
        /// The output directed to inputs.
        /// </summary>
        public TIInput Output
        {
            get
            {
                return _Outputs.Value;
            }
            // The setter first removes every output, then adds the new one. A null value throws
            // after the removal, leaving the pipe with no outputs.
            set
            {
                // Track the input removal.
                RemoveOutputs();

                // Track the input additions.
                AddOutput(value);
            }
        }

		#endregion

		#region Outputs

        /// <summary>
        /// The outputs directed to inputs.
        /// </summary>
        public TIInput[] Outputs
        {
            get
            {
                return _Outputs.Values;
            }
            set
            {
                // Track the input removals.
                RemoveOutputs();

                // Track the input additions.
                AddOutputs(value);
            }
        }
		#endregion

        /// <summary>
        /// Determines whether a specific pipe is an output.
        /// </summary>
        /// <param name="output"></param>
        /// <returns></returns>
        public bool HasOutput(TIInput output)
        {
            foreach (TIInput curOutput in Outputs)
            {
                if (curOutput == output)
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Adds a pipe as an <see cref="Output" />.
        /// </summary>
        /// <param name="output"></param>
        public void AddOutput(TIInput output)
        {
            if (output == null)
            {
                throw new Exception(string.Format("Cannot add null output to {0}.", Label));
            }

            ValidateOutput(output);
            // The handler is subscribed only when the collection actually added the output. Adding
            // a duplicate therefore does not subscribe twice.
            if (_Outputs.Add(output))
            {
                output.OnDisabledChange += OutputDisabledChanged;
                UpdateDisabled();
            }
        }

        /// <summary>
        /// Adds a collection of <see cref="Output" />s.
        /// </summary>
        /// <param name="outputs"></param>
        public void AddOutputs(TIInput[] outputs)
        {
            if (outputs == null)
            {
                throw new Exception(string.Format("Cannot add null outputs to {0}.", Label));
            }
            foreach (TIInput output in outputs)
            {
                AddOutput(output);
            }
        }

        /// <summary>
        /// Removes a pipe as an <see cref="Output" />.
        /// </summary>
        /// <param name="output"></param>
        public bool RemoveOutput(TIInput output)
        {
            if (output == null)
            {
                throw new Exception(string.Format("Cannot remove null output from {0}.", Label));
            }

            if (_Outputs.Remove(output))
            {
                // The handler is unsubscribed before recomputing, so a removed output can no
                // longer change this pipe's disabled state.
                output.OnDisabledChange -= OutputDisabledChanged;
                UpdateDisabled();
                return true;
            }
            return false;
        }

        /// <summary>
        /// Removes a collection of <see cref="Output" />s.
        /// </summary>
        /// <param name="outputs"></param>
        public void RemoveOutputs(TIInput[] outputs)
        {
            if (outputs == null)
            {
                throw new Exception(string.Format("Cannot remove null outputs from {0}.", Label));
            }
            foreach (TIInput output in outputs)
            {
                RemoveOutput(output);
            }
        }

        /// <summary>
        /// Removes all <see cref="Output" />s.
        /// </summary>
        public void RemoveOutputs()
        {
            // This passes the current array to RemoveOutputs, which then removes each entry in
            // turn.
            RemoveOutputs(Outputs);
        }

        private void ValidateOutput(TIInput output)
        {
            // Stream outputs skip the format check. For any other output, a null input format is
            // accepted and is not adopted here.
            var ostream = output as Stream;
            if (ostream == null)
            {
                if (output.InputFormat != null && !output.InputFormat.IsCompatible(OutputFormat))
                {
                    throw new Exception("Input format [" + output.InputFormat + "] of output (" + output.Label + ") is not compatible with output format [" + OutputFormat + "] of self (" + Label + ").");
                }
            }
        }

        private void OutputDisabledChanged()
        {
            UpdateDisabled();
        }

        #endregion

		#region Input

        private TIInputCollection _Outputs;

		#region Input

        /// <summary>
        /// The input directed to outputs.
        /// </summary>
        public TIOutput Input
        {
            get
            {
                return _Inputs.Value;
            }
            set
            {
                // Track the input removal.
                RemoveInputs();

                // Track the input additions.
                AddInput(value);
            }
        }

		#endregion

		#region Inputs

        /// <summary>
        /// The inputs directed to outputs.
        /// </summary>
        public TIOutput[] Inputs
        {
            get
            {
                return _Inputs.Values;
            }
            set
            {
                // Track the input removals.
                RemoveInputs();

                // Track the input additions.
                AddInputs(value);
            }
        }
		#endregion

        /// <summary>
        /// Determines whether a specific pipe is an input.
        /// </summary>
        /// <param name="input"></param>
        public bool HasInput(TIOutput input)
        {
            foreach (TIOutput curInput in Inputs)
            {
                if (curInput == input)
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Adds a pipe as an <see cref="Input" />.
        /// </summary>
        /// <param name="input"></param>
        public void AddInput(TIOutput input)
        {
            // Validate.
            if (input == null)
            {
                throw new Exception(string.Format("Cannot add null input to {0}.", Label));
            }

            // Add.
            ValidateInput(input);
            // The handler is subscribed only on a real addition, so a duplicate input adds no
            // second handler.
            if (_Inputs.Add(input))
            {
                input.OnPausedChange += InputPausedChanged;
                UpdatePaused();
            }
        }

        /// <summary>
        /// Adds a collection of <see cref="Input" />s.
        /// </summary>
        /// <param name="inputs"></param>
        public void AddInputs(TIOutput[] inputs)
        {
            // Validate.
            if (inputs == null)
            {
                throw new Exception(string.Format("Cannot add null inputs to {0}.", Label));
            }

            // Add.
            foreach (TIOutput input in inputs)
            {
                AddInput(input);
            }
        }

        /// <summary>
        /// Removes a pipe as an <see cref="Input" />.
        /// </summary>
        /// <param name="input"></param>
        public bool RemoveInput(TIOutput input)
        {
            // Validate.
            if (input == null)
            {
                throw new Exception(string.Format("Cannot remove null input from {0}.", Label));
            }

            // Remove.
            if (_Inputs.Remove(input))
            {
                input.OnPausedChange -= InputPausedChanged;
                UpdatePaused();
                return true;
            }
            return false;
        }

        /// <summary>
        /// Removes a collection of <see cref="Input" />s.
        /// </summary>
        /// <param name="inputs"></param>
        public void RemoveInputs(TIOutput[] inputs)
        {
            // Validate.
            if (inputs == null)
            {
                throw new Exception(string.Format("Cannot remove null inputs from {0}.", Label));
            }

            // Remove.
            foreach (TIOutput input in inputs)
            {
                RemoveInput(input);
            }
        }

        /// <summary>
        /// Removes all <see cref="Input" />s.
        /// </summary>
        public void RemoveInputs()
        {
            RemoveInputs(Inputs);
        }

        private void ValidateInput(TIOutput input)
        {
            // Stream inputs skip validation. Otherwise, a pipe with no input format adopts a clone
            // of the first input's output format, so later inputs must be compatible with that
            // first one.
            var ostream = input as Stream;
            if (ostream == null)
            {
                if (InputFormat == null)
                {
                    // A clone is stored so that later changes to the input's format object do not
                    // change this pipe's input format.
                    InputFormat = input.OutputFormat.Clone();
                }

                if (!input.OutputFormat.IsCompatible(InputFormat))
                {
                    throw new Exception("Output format [" + input.OutputFormat + "] of input (" + input.Label + ") is not compatible with input format [" + InputFormat + "] of self (" + Label + ").");
                }
            }
        }

        private void InputPausedChanged()
        {
            UpdatePaused();
        }

        #endregion

		#region Sdp

        public Error ProcessSdpMediaDescriptionFromInput(MediaDescription mediaDescription, bool isOffer, bool isLocalDescription)
        {
            Error ret;
            // This pipe's handler runs first. Traversal stops at the first output that reports an
            // error; later outputs are not visited.
            ret = DoProcessSdpMediaDescription(mediaDescription, isOffer, isLocalDescription);
            foreach (TIInput output in Outputs)
            {
                if (ret != null)
                    return ret;

                ret = output.ProcessSdpMediaDescriptionFromInput(mediaDescription, isOffer, isLocalDescription);
            }
            return ret;
        }

        public Error ProcessSdpMediaDescriptionFromOutput(MediaDescription mediaDescription, bool isOffer, bool isLocalDescription)
        {
            Error ret;
            // This is the same as the downstream walk, but it goes upstream through the inputs.
            ret = DoProcessSdpMediaDescription(mediaDescription, isOffer, isLocalDescription);
            foreach (TIOutput input in Inputs)
            {
                if (ret != null)
                    return ret;

                ret = input.ProcessSdpMediaDescriptionFromOutput(mediaDescription, isOffer, isLocalDescription);
            }
            return ret;
        }

        protected virtual Error DoProcessSdpMediaDescription(MediaDescription mediaDescription, bool isOffer, bool isLocalDescription)
        {
            return null;
        }

        #endregion

		#region JSON

        /// <summary>
        /// Returns a JSON representation of this pipe and everything
        /// downstream of it via <see cref="Outputs" />.
        /// </summary>
        public virtual string PipelineJsonFromInput
        {
            get
            {
                return "{ " + PipelineJsonBase + ", " + PipelineJsonOutputs + " }";
            }
        }

        /// <summary>
        /// Returns a JSON representation of this pipe and everything
        /// upstream of it via <see cref="Inputs" />.
        /// </summary>
        public virtual string PipelineJsonFromOutput
        {
            get
            {
                return "{ " + PipelineJsonBase + ", " + PipelineJsonInputs + " }";
            }
        }

        /// <summary>
        /// Returns a JSON representation of the core parts of the pipeline.
        /// </summary>
        public string PipelineJson
        {
            get
            {
                return "{ " + PipelineJsonBase + ", " + PipelineJsonInputs + ", " + PipelineJsonOutputs + " }";
            }
        }

        /// <summary>
        /// Returns the base JSON representation of a pipe.
        /// </summary>
        protected string PipelineJsonBase
        {
            get
            {
                // Disabled is part of the JSON, so producing JSON recomputes the disabled state
                // and can raise OnDisabledChange.
                return PipelineJsonId + ", " + PipelineJsonLabel + ", " + PipelineJsonTag + ", " + PipelineJsonDisabled + ", " + PipelineJsonInput + ", " + PipelineJsonOutput;
            }
        }

        private string PipelineJsonId
        {
            get
            {
                return "\"id\": " + JsonSerializer.SerializeString(Id);
            }
        }

        private string PipelineJsonLabel
        {
            get
            {
                return "\"label\": " + JsonSerializer.SerializeString(Label);
            }
        }

        private string PipelineJsonTag
        {
            get
            {
                return "\"tag\": " + JsonSerializer.SerializeString(Tag);
            }
        }

        private string PipelineJsonInput
        {
            get
            {
                return "\"inputFormat\": " + (InputFormat == null ? "null" : JsonSerializer.SerializeString(InputFormat.ToString()));
            }
        }

        private string PipelineJsonOutput
        {
            get
            {
                return "\"outputFormat\": " + (OutputFormat == null ? "null" : JsonSerializer.SerializeString(OutputFormat.ToString()));
            }
        }

        private string PipelineJsonDisabled
        {
            get
            {
                return "\"disabled\": " + (Disabled ? "true" : "false");
            }
        }

        /// <summary>
        /// Returns the inputs JSON.
        /// </summary>
        protected string PipelineJsonInputs
        {
            get
            {
                List<string> jsons = new List<string>();
                foreach (TIOutput input in Inputs)
                {
                    // Each input writes itself with its own inputs only, so the upstream part does
                    // not repeat this pipe's downstream side.
                    jsons.Add(input.PipelineJsonFromOutput);
                }
                return "\"inputs\": [" + string.Join(", ", jsons.ToArray()) + "]";
            }
        }

        /// <summary>
        /// Returns the outputs JSON.
        /// </summary>
        protected string PipelineJsonOutputs
        {
            get
            {
                List<string> jsons = new List<string>();
                foreach (TIInput output in Outputs)
                {
                    // Each output writes itself with its own outputs only, so the downstream part
                    // does not repeat this pipe's upstream side.
                    jsons.Add(output.PipelineJsonFromInput);
                }
                return "\"outputs\": [" + string.Join(", ", jsons.ToArray()) + "]";
            }
        }

        #endregion

		#region CCFB
        /// <summary>
        /// Call this method to let the pipe know that a new RTCP CCM
        /// feedback message is about to be sent. This will allow the
        /// pipe to start counting for congestion control.
        /// </summary>
        public void IncrementCcmSequenceNumber()
        {
            // The CCM counter belongs to the first input. Calls are passed upstream until a pipe
            // handles them, and nothing happens when there is no input.
            TIOutput input = Input;
            if (input != null)
            {
                input.IncrementCcmSequenceNumber();
            }
        }

        /// <summary>
        /// Gets the current sequence number used for RTCP feedback.
        /// </summary>
        /// <returns>The current sequence number.</returns>
        public int GetCcmSequenceNumber()
        {
            TIOutput input = Input;
            if (input != null)
            {
                return input.GetCcmSequenceNumber();
            }
            // With no input there is no counter, so 0 is returned.
            return 0;
        }
        #endregion

		#region Stats

        public void ProcessTrackStatsFromInput(MediaTrackStats trackStats)
        {
            // The muted flag sticks once set: a stage marks the track muted only while it is
            // enabled and mutes either edge. The same stats object then passes downstream to every
            // output.
            trackStats.Muted = (trackStats.Muted || (!Disabled && (InputMuted || OutputMuted)));

            DoProcessTrackStatsFromInput(trackStats);
            foreach (TIInput input in Outputs)
            {
                input.ProcessTrackStatsFromInput(trackStats);
            }
        }

        public void ProcessTrackStatsFromOutput(MediaTrackStats trackStats)
        {
            // This is the same muted rule, applied while the stats pass upstream through every
            // input.
            trackStats.Muted = (trackStats.Muted || (!Disabled && (InputMuted || OutputMuted)));

            DoProcessTrackStatsFromOutput(trackStats);
            foreach (TIOutput output in Inputs)
            {
                output.ProcessTrackStatsFromOutput(trackStats);
            }
        }

        protected virtual void DoProcessTrackStatsFromInput(MediaTrackStats trackStats)
        {
        }

        protected virtual void DoProcessTrackStatsFromOutput(MediaTrackStats trackStats)
        {
        }

        public void ProcessSinkStatsFromInput(MediaSinkStats sinkStats)
        {
            DoProcessSinkStatsFromInput(sinkStats);
            foreach (TIInput input in Outputs)
            {
                input.ProcessSinkStatsFromInput(sinkStats);
            }
        }

        public void ProcessSourceStatsFromOutput(MediaSourceStats sourceStats)
        {
            DoProcessSourceStatsFromOutput(sourceStats);
            foreach (TIOutput output in Inputs)
            {
                output.ProcessSourceStatsFromOutput(sourceStats);
            }
        }

        protected virtual void DoProcessSinkStatsFromInput(MediaSinkStats sinkStats)
        {
        }

        protected virtual void DoProcessSourceStatsFromOutput(MediaSourceStats sourceStats)
        {
        }

        #endregion

        private long _OutputSynchronizationSource = -1;
        /// <summary>
        /// A hint for downstream pipes and media stacks to use for the outgoing SSRC.
        /// Only valid if transform types match, and may be ignored.
        /// </summary>
        public long OutputSynchronizationSource
        {
            get
            {
                // An explicit SSRC wins. Otherwise the first input with a non-negative SSRC
                // supplies it, which searches upstream recursively. -1 means none is set anywhere.
                if (_OutputSynchronizationSource != -1)
                {
                    return _OutputSynchronizationSource;
                }
                else
                {
                    foreach (TIOutput input in Inputs)
                    {
                        long outputSsrc = input.OutputSynchronizationSource;
                        if (outputSsrc != -1)
                        {
                            return outputSsrc;
                        }
                    }
                }
                return -1;
            }
            set
            {
                _OutputSynchronizationSource = value;
            }
        }

        private long _InputSynchronizationSource = -1;
        /// <summary>
        /// A hint for upstream pipes to use for the incoming SSRC.
        /// Only valid if transform types match, and may be ignored.
        /// </summary>
        public long InputSynchronizationSource
        {
            get
            {
                // An explicit SSRC wins. Otherwise the value comes from the first output that has
                // one, searching downstream recursively.
                if (_InputSynchronizationSource != -1)
                {
                    return _InputSynchronizationSource;
                }
                else
                {
                    foreach (TIInput output in Outputs)
                    {
                        long inputSsrc = output.InputSynchronizationSource;
                        if (inputSsrc != -1)
                        {
                            return inputSsrc;
                        }
                    }
                }
                return -1;
            }
            set
            {
                _InputSynchronizationSource = value;
            }
        }

        private string _InputRtpStreamId;
        /// <summary>
        /// A hint for upstream pipes to use for the incoming RtpStreamId.
        /// Only valid if transform types match, and may be ignored.
        /// </summary>
        public string InputRtpStreamId
        {
            get
            {
                // The same rule applies to the stream id, with null meaning unset.
                if (_InputRtpStreamId != null)
                {
                    return _InputRtpStreamId;
                }
                else
                {
                    foreach (TIInput output in Outputs)
                    {
                        string inputSsrc = output.InputRtpStreamId;
                        if (inputSsrc != null)
                        {
                            return inputSsrc;
                        }
                    }
                }
                return null;
            }
            set
            {
                _InputRtpStreamId = value;
            }
        }

        private bool _OutputDeactivated = false;
        /// <summary>
        /// A hint for downstream pipes and media stacks for whether the outgoing
        /// source is actively processing and generating media. Only valid if 
        /// transform types match, and may be ignored.
        /// </summary>
        public bool OutputDeactivated
        {
            get
            {
                return _OutputDeactivated;
            }
            set
            {
                // Any change to either edge recomputes the disabled state, which can raise
                // OnDisabledChange.
                _OutputDeactivated = value;
                UpdateDisabled();
            }
        }

        private bool _InputDeactivated = false;
        /// <summary>
        /// A hint for upstream pipes for whether the incoming source should
        /// actively process and generate media. Only valid if transform types match,
        /// and may be ignored.
        /// </summary>
        public bool InputDeactivated
        {
            get
            {
                return _InputDeactivated;
            }
            set
            {
                _InputDeactivated = value;
                UpdateDisabled();
            }
        }

        /// <summary>
        /// Whether any edge is over-constrained up the pipeline. This normally indicate that the
        /// target pipeline cannot be realized.
        /// </summary>
        public bool OverConstrained
        {
            get
            {
                return OverConstrainedInput || OverConstrainedOutput;
            }
        }

        /// <summary>
        /// Whether the input edge is over-constrained up the pipeline. This normally indicates
        /// that the upstream processing logic has failed.
        /// </summary>
        public virtual bool OverConstrainedInput
        {
            get
            {
                return OverConstrainedInputBitrate;
            }
        }

        /// <summary>
        /// Whether the output edge is over-constrained up the pipeline. This normally indicates
        /// that the downstream processing logic has failed.
        /// </summary>
        public virtual bool OverConstrainedOutput
        {
            get
            {
                return OverConstrainedOutputBitrate;
            }
        }

        /// <summary>
        /// Whether either edge is over-constrained. This normally indicates that
        /// the target pipeline cannot be realized.
        /// </summary>
        public bool OverConstrainedBitrate
        {
            get
            {
                return OverConstrainedInputBitrate || OverConstrainedOutputBitrate;
            }
        }

        /// <summary>
        /// Whether the input edge is over-constrained.
        /// </summary>
        public bool OverConstrainedInputBitrate
        {
            get
            {
                // The edge counts as over-constrained when its combined minimum and maximum
                // conflict, as decided by ConstraintUtility.
                return ConstraintUtility.OverConstrained(MinInputBitrate, MaxInputBitrate);
            }
        }

        /// <summary>
        /// Whether the output edge is over-constrained.
        /// </summary>
        public bool OverConstrainedOutputBitrate
        {
            get
            {
                return ConstraintUtility.OverConstrained(MinOutputBitrate, MaxOutputBitrate);
            }
        }

        private int _MinInputBitrate = -1;
        /// <summary>
        /// The minimum input bitrate.
        /// </summary>
        public virtual int MinInputBitrate
        {
            get
            {
                // A downstream minimum can only tighten this value. Each output's minimum is
                // folded in with ConstraintUtility.Max, starting from this pipe's own value, where
                // -1 means none.
                int ret = _MinInputBitrate;
                foreach (TIInput output in Outputs)
                {
                    ret = ConstraintUtility.Max(ret, output.MinInputBitrate);
                }
                return ret;
            }
            protected set
            {
                _MinInputBitrate = value;
            }
        }

        private int _MaxInputBitrate = -1;
        /// <summary>
        /// The maximum input bitrate.
        /// </summary>
        public virtual int MaxInputBitrate
        {
            get
            {
                // Downstream maxima are folded in with ConstraintUtility.Min, so the strictest
                // maximum among this pipe and its outputs wins.
                int ret = _MaxInputBitrate;
                foreach (TIInput output in Outputs)
                {
                    ret = ConstraintUtility.Min(ret, output.MaxInputBitrate);
                }
                return ret;
            }
            protected set
            {
                _MaxInputBitrate = value;
            }
        }

        private int _MinOutputBitrate = -1;
        /// <summary>
        /// The minimum output bitrate.
        /// </summary>
        public virtual int MinOutputBitrate
        {
            get
            {
                // Output bitrate limits come from upstream: each input's minimum is folded in with
                // ConstraintUtility.Max.
                int ret = _MinOutputBitrate;
                foreach (TIOutput input in Inputs)
                {
                    ret = ConstraintUtility.Max(ret, input.MinOutputBitrate);
                }
                return ret;
            }
            protected set
            {
                _MinOutputBitrate = value;
            }
        }

        private int _MaxOutputBitrate = -1;
        /// <summary>
        /// The maximum output bitrate.
        /// </summary>
        public virtual int MaxOutputBitrate
        {
            get
            {
                // Each input's maximum is folded in with ConstraintUtility.Min.
                int ret = _MaxOutputBitrate;
                foreach (TIOutput input in Inputs)
                {
                    ret = ConstraintUtility.Min(ret, input.MaxOutputBitrate);
                }
                return ret;
            }
            protected set
            {
                _MaxOutputBitrate = value;
            }
        }

        private int _TargetOutputBitrate = -1;
        /// <summary>
        /// The target output bitrate, clamped to the minimum and maximum output bitrates.
        /// </summary>
        public virtual int TargetOutputBitrate
        {
            get
            {
                // The lowest target among this pipe and its inputs is chosen, then clamped into
                // the combined output range. A target above the maximum is lowered to that
                // maximum.
                int ret = _TargetOutputBitrate;
                foreach (TIOutput input in Inputs)
                {
                    ret = ConstraintUtility.Min(ret, input.TargetOutputBitrate);
                }
                return ConstraintUtility.Clamp(ret, MinOutputBitrate, MaxOutputBitrate);
            }
            protected set
            {
                _TargetOutputBitrate = value;
            }
        }

        /// <summary>
        /// Unified access to input edge information.
        /// </summary>
        public virtual EncodingInfo MinInputEncoding
        {
            get
            {
                return new EncodingInfo()
                {
                    RtpStreamId = InputRtpStreamId,
                    SynchronizationSource = InputSynchronizationSource,
                    Deactivated = InputDeactivated,
                    Bitrate = MinInputBitrate
                };
            }
            // A null value clears the edge: the input becomes active and the minimum becomes
            // unconstrained. The stream id and SSRC are adopted only when none is set yet, so an
            // existing value is never overwritten.
            protected set
            {
                if (value == null)
                {
                    InputDeactivated = false;
                    MinInputBitrate = -1;
                    return;
                }
                if (InputRtpStreamId == null)
                {
                    InputRtpStreamId = value.RtpStreamId;
                }
                if (InputSynchronizationSource < 0)
                {
                    InputSynchronizationSource = value.SynchronizationSource;
                }
                InputDeactivated = value.Deactivated;
                MinInputBitrate = value.Bitrate;
            }
        }

        /// <summary>
        /// Unified access to input edge information.
        /// </summary>
        public virtual EncodingInfo MaxInputEncoding
        {
            get
            {
                return new EncodingInfo()
                {
                    RtpStreamId = InputRtpStreamId,
                    SynchronizationSource = InputSynchronizationSource,
                    Deactivated = InputDeactivated,
                    Bitrate = MaxInputBitrate
                };
            }
            // This follows the same rules as MinInputEncoding, but for the maximum input bitrate.
            protected set
            {
                if (value == null)
                {
                    InputDeactivated = false;
                    MaxInputBitrate = -1;
                    return;
                }
                if (InputRtpStreamId == null)
                {
                    InputRtpStreamId = value.RtpStreamId;
                }
                if (InputSynchronizationSource < 0)
                {
                    InputSynchronizationSource = value.SynchronizationSource;
                }
                InputDeactivated = value.Deactivated;
                MaxInputBitrate = value.Bitrate;
            }
        }

        /// <summary>
        /// Unified access to output edge information.
        /// </summary>
        public virtual EncodingInfo MinOutputEncoding
        {
            get
            {
                return new EncodingInfo()
                {
                    SynchronizationSource = OutputSynchronizationSource,
                    Deactivated = OutputDeactivated,
                    Bitrate = MinOutputBitrate
                };
            }
            // A null value clears the output edge. The SSRC is adopted only while none is set,
            // which includes one inherited from inputs through the getter.
            protected set
            {
                if (value == null)
                {
                    OutputDeactivated = false;
                    MinOutputBitrate = -1;
                    return;
                }
                if (OutputSynchronizationSource < 0)
                {
                    OutputSynchronizationSource = value.SynchronizationSource;
                }
                OutputDeactivated = value.Deactivated;
                MinOutputBitrate = value.Bitrate;
            }
        }

        /// <summary>
        /// Unified access to output edge information.
        /// </summary>
        public virtual EncodingInfo MaxOutputEncoding
        {
            get
            {
                return new EncodingInfo()
                {
                    SynchronizationSource = OutputSynchronizationSource,
                    Deactivated = OutputDeactivated,
                    Bitrate = MaxOutputBitrate
                };
            }
            // This follows the same rules as MinOutputEncoding, but for the maximum output
            // bitrate.
            protected set
            {
                if (value == null)
                {
                    OutputDeactivated = false;
                    MaxOutputBitrate = -1;
                    return;
                }
                if (OutputSynchronizationSource < 0)
                {
                    OutputSynchronizationSource = value.SynchronizationSource;
                }
                OutputDeactivated = value.Deactivated;
                MaxOutputBitrate = value.Bitrate;
            }
        }

        /// <summary>
        /// Unified access to output edge information.
        /// </summary>
        public virtual EncodingInfo TargetOutputEncoding
        {
            get
            {
                return new EncodingInfo()
                {
                    SynchronizationSource = OutputSynchronizationSource,
                    Deactivated = OutputDeactivated,
                    Bitrate = TargetOutputBitrate
                };
            }
            // This follows the same rules, but sets the target output bitrate.
            protected set
            {
                if (value == null)
                {
                    OutputDeactivated = false;
                    TargetOutputBitrate = -1;
                    return;
                }
                if (OutputSynchronizationSource < 0)
                {
                    OutputSynchronizationSource = value.SynchronizationSource;
                }
                OutputDeactivated = value.Deactivated;
                TargetOutputBitrate = value.Bitrate;
            }
        }

        /// <summary>
        /// The system delay in milliseconds associated with this pipe. This
        /// is useful for sending hints downstream regarding latency.
        /// </summary>
        public long SystemDelay { get; protected set; }

        /// <summary>
        /// The sum of pipeline system delays, starting with this pipe and
        /// continuing down the first output compatible with <paramref name="outputFormat" />.
        /// </summary>
        /// <param name="outputFormat">The output format.</param>
        /// <returns>The total delay.</returns>
        public long GetPipelineSystemDelay(TFormat outputFormat)
        {
            // Only the first output whose input format is compatible is followed. Delays on other
            // branches are ignored, and a pipe with no matching output adds only its own delay.
            foreach (TIInput input in Outputs)
            {
                TFormat inputFormat = input.InputFormat;
                if (inputFormat != null && inputFormat.IsCompatible(outputFormat))
                {
                    return SystemDelay + input.GetPipelineSystemDelay(outputFormat);
                }
            }
            return SystemDelay;
        }

        /// <summary>
        /// Whether or not the output is muted.
        /// </summary>
        public bool OutputMuted { get; set; }

        /// <summary>
        /// Whether or not the input is muted.
        /// </summary>
        public bool InputMuted { get; set; }

        private bool _OutputSynchronizable = false;
        /// <summary>
        /// Whether this pipe or any of its inputs signals that the output
        /// is synchronizable.
        /// </summary>
        public bool OutputSynchronizable 
        {
            get
            {
                // True if this pipe says so or any input does, found by searching upstream
                // recursively.
                if (_OutputSynchronizable)
                    return true;

                foreach (TIOutput input in Inputs)
                {
                    if (input.OutputSynchronizable)
                    {
                        return true;
                    }
                }
                return false;
            }
            protected set
            {
                _OutputSynchronizable = true;
            }
        }

        public override string ToString()
        {
            return Label;
        }
    }
}
