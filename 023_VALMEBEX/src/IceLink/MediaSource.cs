/*
 * Defines a generic base for a media source that produces frames and pushes them into attached
 * downstream inputs, called outputs here. A state machine guarded by _StateLock (New, Starting,
 * Started, Stopping, Stopped, Destroying, Destroyed) wraps the subclass hooks DoStart, DoStop and
 * DoDestroy, and Start and Stop report through promises. Subclasses call RaiseFrame, which stamps
 * the frame and fans it out to usable outputs, cloning it when more than one will receive it. The
 * Disabled flag is recomputed whenever outputs are added or removed, an output changes its own
 * disabled flag, or deactivation changes, and OnDisabledChange fires on each real transition. Stop
 * waits on volatile in-flight flags so that DoStop never runs while a frame or control-frame
 * delivery is still inside this class.
 */
#define ICELINK

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// An abstract implementation of a media source.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public abstract class MediaSource<TIOutput, TIInput, TIInputCollection, TSource, TFrame, TBuffer, TBufferCollection, TFormat> : VALMEBEX.IceLink.MediaSourceBase, VALMEBEX.IceLink.IMediaOutput<TIOutput, TIInput, TFrame, TBuffer, TBufferCollection, TFormat>, VALMEBEX.IceLink.IOutput<TIOutput, TIInput, TFrame, TBuffer, TBufferCollection, TFormat>, VALMEBEX.IceLink.IElement, VALMEBEX.IceLink.IMediaElement where TIOutput : class, VALMEBEX.IceLink.IMediaOutput<TIOutput, TIInput, TFrame, TBuffer, TBufferCollection, TFormat> where TIInput : class, VALMEBEX.IceLink.IMediaInput<TIOutput, TIInput, TFrame, TBuffer, TBufferCollection, TFormat> where TIInputCollection : VALMEBEX.IceLink.IMediaInputCollection<TIOutput, TIInput, TFrame, TBuffer, TBufferCollection, TFormat, TIInputCollection> where TSource : TIOutput where TFrame : VALMEBEX.IceLink.MediaFrame<TBuffer, TBufferCollection, TFormat, TFrame> where TBuffer : VALMEBEX.IceLink.MediaBuffer<TFormat, TBuffer> where TBufferCollection : VALMEBEX.IceLink.MediaBufferCollection<TBuffer, TBufferCollection, TFormat> where TFormat : VALMEBEX.IceLink.MediaFormat<TFormat>
    {
        #region Members

        /// <summary>
        /// Static fields are per constructed generic type, so each closed MediaSource type holds
        /// its own logger field, but every one is requested with the same open generic type.
        /// </summary>
        private static VALMEBEX.IceLink.ILog _log = VALMEBEX.IceLink.Log.GetLogger(typeof(MediaSource<,,,,,,,>));
        /// <summary>
        /// Obtained by Label in the constructor and ticked once for each RaiseFrame call that
        /// passes the first state check. Destroy destroys it and sets it to null, which is why
        /// every use is null-checked.
        /// </summary>
        private VALMEBEX.IceLink.Diagnostics.RateTimer _diagnosticTimer;
        /// <summary>
        /// Replaced only through the Input setter, which refuses while Started, or through
        /// ChangeInput, which restarts a started source around the swap.
        /// </summary>
        private VALMEBEX.IceLink.SourceInput _Input;
        /// <summary>
        /// These three flags are set for the duration of RaiseFrame, ProcessControlFrames and
        /// RaiseControlFrameResponses. StopInternal polls them without a lock, and volatile makes
        /// the delivery threads' writes visible to that polling thread.
        /// </summary>
        private volatile bool _RaisingFrame = false;
        private volatile bool _ProcessingControlFrames = false;
        private volatile bool _RaisingControlFrameResponses = false;
        /// <summary>
        /// Created once in the constructor with this source as owner. Every add and remove goes
        /// through it, and Destroy destroys it after the state reaches Destroyed.
        /// </summary>
        private TIInputCollection _Outputs;
        /// <summary>
        /// Backing for OutputDeactivated. Write it through that property so UpdateDisabled reruns.
        /// </summary>
        private bool _OutputDeactivated;
        #endregion

        #region Constructors

        /// <summary>
        /// Initializes a new instance of the media source.
        /// </summary>
        public MediaSource(TFormat outputFormat)
        {
            VALMEBEX.IceLink.License.CheckKey();
            OutputFormat = outputFormat;
            // Replaces the -1 default. RaiseFrame stamps frames with this value whenever it is not
            // -1, and the three encoding setters adopt an encoding's value only while this is
            // negative.
            OutputSynchronizationSource = VALMEBEX.IceLink.Utility.GenerateSynchronizationSource();
            // The double cast through object is needed because no generic constraint can state
            // that this class is a TIOutput. The abstract CreateInputCollection runs here, before
            // the subclass constructor body, so an override must not depend on fields that the
            // subclass sets in its own constructor.
            _Outputs = CreateInputCollection((TIOutput)(object)this);
            // Label is abstract and is read here during base construction, so the same rule
            // applies: its override must work before the subclass constructor body has run.
            _diagnosticTimer = VALMEBEX.IceLink.Diagnostics.Timers.GetRateTimer(Label);
        }
        #endregion

        #region Abstracts

        /// <summary>
        /// Gets the label of the media source.
        /// </summary>
        public abstract string Label { get; }

        /// <summary>
        /// Creates the input collection.
        /// </summary>
        protected abstract TIInputCollection CreateInputCollection(TIOutput output);

        /// <summary>
        /// Called when the source is started.
        /// </summary>
        protected abstract VALMEBEX.IceLink.Future<object> DoStart();

        /// <summary>
        /// Called when the source is stopped.
        /// </summary>
        protected abstract VALMEBEX.IceLink.Future<object> DoStop();
        #endregion

        #region Deactivated

        /// <summary>
        /// Gets or sets a value indicating whether the output is deactivated.
        /// </summary>
        public bool Deactivated
        {
            // Alias of OutputDeactivated, so setting it also reruns UpdateDisabled.
            get { return OutputDeactivated; }
            set { OutputDeactivated = value; }
        }
        #endregion

        #region Disabled

        #region Backing

        /// <summary>
        /// Recomputes Disabled, stores it in _Disabled and returns it. Example: not deactivated,
        /// format not injected, outputs [A disabled, B compatible] gives A false, then B true, so
        /// the result is false, and OnDisabledChange fires if the previous value was true.
        /// </summary>
        protected bool UpdateDisabled()
        {
            // Starts as true, so a deactivated source, or a non-injected one with no usable
            // output, ends up disabled.
            bool disabled = true;
            if (!OutputDeactivated)
            {
                //if output is injected, always available
                if (OutputFormat.IsInjected)
                {
                    // An injected output format counts as available even with zero outputs
                    // attached.
                    disabled = false;
                }
                //otherwise, check all outputs
                else
                {
                    // The loop stops at the first output that can take frames. With an empty
                    // collection the result stays true.
                    foreach (TIInput output in Outputs)
                    {
                        if (OutputCanProcessFrame(output))
                        {
                            disabled = false;
                            break;
                        }
                    }
                }
            }

            // The event is raised only on a real change. Because the Disabled getter comes through
            // here too, reading Disabled can itself fire OnDisabledChange.
            if (_Disabled != disabled)
            {
                _Disabled = disabled;
                // Raised synchronously on whichever thread triggered the recompute: AddOutput,
                // RemoveOutput, an output's own OnDisabledChange, OutputDeactivated, or a read of
                // Disabled.
                RaiseDisabledChange();
            }

            return disabled;
        }
        #endregion

        #region Derived

        /// <summary>
        /// Gets a value indicating whether this <see cref="MediaSource&lt;TSource, TFrame, TBuffer&gt;"/> is disabled.
        /// </summary>
        public virtual bool Disabled
        {
            // Not a cached read. Each access runs UpdateDisabled, including its event.
            get { return UpdateDisabled(); }
        }

        /// <summary>
        /// An output qualifies when it is enabled, has a compatible input format and has an
        /// overlapping bitrate range, where -1 means unbounded. Example: our max 500 and their min
        /// 800 gives false; our min 300 and their max 200 gives false; our max -1 skips the first
        /// bitrate test.
        /// </summary>
        protected virtual bool OutputCanProcessFrame(TIInput output)
        {
            if (output.Disabled)
            {
                return false;
            }

            TFormat outputFormat = OutputFormat;
            TFormat inputFormat = output.InputFormat;

            //see if compatible
            if (inputFormat == null || !inputFormat.IsCompatible(outputFormat))
            {
                return false;
            }

            //see if bitrates are compatible
            int ourMax = MaxOutputBitrate;
            int theirMin = output.MinInputBitrate;
            // The ranges are compared only when both ends are bounded. Either side being -1 skips
            // the test.
            if (theirMin != -1 && ourMax != -1)
            {
                if (theirMin > ourMax)
                {
                    return false;
                }
            }
            int ourMin = MinOutputBitrate;
            int theirMax = output.MaxInputBitrate;
            if (theirMax != -1 && ourMin != -1)
            {
                if (theirMax < ourMin)
                {
                    return false;
                }
            }

            return true;
        }

        protected void RaiseDisabledChange()
        {
            // The handler is copied to a local first, so an unsubscribe between the null check and
            // the call cannot cause a NullReferenceException. The other raise sites in this class
            // follow the same pattern.
            VALMEBEX.IceLink.Action0 onDisabledChange = OnDisabledChange;
            if (onDisabledChange != null)
            {
                onDisabledChange();
            }
        }

        public event VALMEBEX.IceLink.Action0 OnDisabledChange;
        #endregion
        #endregion

        #region Paused

        #region Backing

        /// <summary>
        /// Starts as true, matching UpdateDisabled's default. The first recompute that finds a
        /// usable output therefore raises OnDisabledChange.
        /// </summary>
        private bool _Disabled = true;
        #endregion

        #region Derived

        /// <summary>
        /// Gets a value indicating whether this <see cref="MediaSource&lt;TSource, TFrame, TBuffer&gt;"/> is paused.
        /// </summary>
        public virtual bool Paused
        {
            // True in every state except Started, including New, Starting and Stopped.
            get { return State != MediaSourceState.Started; }
        }

        /// <summary>
        /// Called only from the State setter, once when Started is entered and once when it is
        /// left.
        /// </summary>
        protected void RaisePausedChange()
        {
            VALMEBEX.IceLink.Action0 onPausedChange = OnPausedChange;
            if (onPausedChange != null)
            {
                onPausedChange();
            }
        }

        public event VALMEBEX.IceLink.Action0 OnPausedChange;
        #endregion
        #endregion

        #region Persistent

        /// <summary>
        /// Gets or sets a value indicating whether this <see cref="MediaSource&lt;TSource, TFrame, TBuffer&gt;"/> is persistent.
        /// </summary>
        public bool Persistent { get; set; }
        #endregion

        #region OnRaiseFrame

        /// <summary>
        /// Occurs when the source raises a frame.
        /// </summary>
        public event VALMEBEX.IceLink.Action1<TFrame> OnRaiseFrame;
        #endregion

        #region OnRaisedFrame

        /// <summary>
        /// Occurs when the source raised a frame.
        /// </summary>
        public event VALMEBEX.IceLink.Action1<TFrame> OnRaisedFrame;
        #endregion

        #region OnProcessControlFrames

        /// <summary>
        /// Occurs when the sink processes control frames.
        /// </summary>
        public event VALMEBEX.IceLink.Action1<VALMEBEX.IceLink.MediaControlFrame[]> OnProcessControlFrames;
        #endregion

        #region OnRaiseControlFrameResponses

        /// <summary>
        /// Occurs when the sink raises control frame responses.
        /// </summary>
        public event VALMEBEX.IceLink.Action1<VALMEBEX.IceLink.MediaControlFrame[]> OnRaiseControlFrameResponses;
        #endregion

        #region OutputSynchronizationSource

        /// <summary>
        /// Gets or sets the synchronization source to be used for outgoing media.
        /// </summary>
        public long SynchronizationSource
        {
            // Alias of OutputSynchronizationSource.
            get { return OutputSynchronizationSource; }
            set { OutputSynchronizationSource = value; }
        }
        #endregion

        #region OutputFormat

        /// <summary>
        /// Gets the format of the media delivered to the output.
        /// </summary>
        public TFormat OutputFormat { get; private set; }
        #endregion

        #region OutputMuted

        /// <summary>
        /// Gets or sets a value indicating whether this <see cref="MediaSource&lt;TSource, TFrame, TBuffer&gt;"/> output is muted.
        /// </summary>
        public bool Muted
        {
            // Alias of OutputMuted. A muted source still delivers frames, with the last buffer
            // muted in place by RaiseFrame.
            get { return OutputMuted; }
            set { OutputMuted = value; }
        }
        #endregion

        #region Input

        #region Backing

        /// <summary>
        /// -1 means no value. While it stays -1, RaiseFrame leaves each frame's own synchronization
        /// source untouched.
        /// </summary>
        private long _OutputSynchronizationSource = -1;
        #endregion

        #region Derived

        /// <summary>
        /// Gets or sets the input.
        /// </summary>
        public virtual VALMEBEX.IceLink.SourceInput Input
        {
            get
            {
                return _Input;
            }

            set
            {
                // Only Started is refused. Setting the input during Starting or Stopping is
                // allowed, and the state is read without the lock.
                if (State == MediaSourceState.Started)
                {
                    throw new System.Exception("Cannot set input while the source is started. Use ChangeInput instead or stop the source first.");
                }

                _Input = value;
            }
        }
        #endregion

        #region GetInputs

        /// <summary>
        /// Gets the inputs.
        /// </summary>
        public virtual VALMEBEX.IceLink.Future<VALMEBEX.IceLink.SourceInput[]> GetInputs()
        {
            // The base returns an already resolved, empty array. Sources that can enumerate inputs
            // override this.
            var promise = new VALMEBEX.IceLink.Promise<VALMEBEX.IceLink.SourceInput[]>();
            promise.Resolve(new VALMEBEX.IceLink.SourceInput[] { });
            return promise;
        }
        #endregion

        #region ChangeInput

        /// <summary>
        /// Changes the input.
        /// </summary>
        public virtual VALMEBEX.IceLink.Future<object> ChangeInput(VALMEBEX.IceLink.SourceInput input)
        {
            return DoChangeInput(new VALMEBEX.IceLink.Promise<object>(), input);
        }

        private VALMEBEX.IceLink.Future<object> DoChangeInput(VALMEBEX.IceLink.Promise<object> promise, VALMEBEX.IceLink.SourceInput input)
        {
            // The promise is settled through ManagedThread.Dispatch rather than inline, as in the
            // not-started branch below.
            if (input == _Input)
            {
                VALMEBEX.IceLink.ManagedThread.Dispatch(() => promise.Resolve(null));
            }
            else if (State == MediaSourceState.Started)
            {
                // While started, the input is swapped between a full Stop and Start, so DoStop and
                // DoStart each see a single consistent input. The promise settles only after the
                // restart. If Stop fails, the input is not changed.
                Stop().Then(result =>
                {
                    _Input = input;
                    return Start();
                }, exception => promise.Reject(exception)).Then(result => promise.Resolve(null), exception => promise.Reject(exception));
            }
            else
            {
                // In every state other than Started, the assignment and the resolution happen
                // together on the dispatched call, and the state is not re-checked there.
                VALMEBEX.IceLink.ManagedThread.Dispatch(() =>
                {
                    _Input = input;
                    promise.Resolve(null);
                });
            }
            return promise;
        }
        #endregion
        #endregion

        #region OnStateChange

        #region Backing

        private MediaSourceState _State = MediaSourceState.New;
        /// <summary>
        /// Guards every transition. Lock is reentrant in C#, so the State setter can take it again
        /// inside StartInternal, StopInternal and Destroy.
        /// </summary>
        private object _StateLock = new object();
        #endregion

        #region Derived

        /// <summary>
        /// Gets a value indicating whether this instance is started.
        /// </summary>
        public bool IsStarted
        {
            get { return State == MediaSourceState.Started; }
        }

        /// <summary>
        /// Gets a value indicating whether this instance is stopped.
        /// </summary>
        public bool IsStopped
        {
            get { return State == MediaSourceState.Stopped; }
        }

        /// <summary>
        /// Gets a value indicating whether this instance is destroyed.
        /// </summary>
        public bool IsDestroyed
        {
            get { return State == MediaSourceState.Destroyed; }
        }

        /// <summary>
        /// Gets the state of the media source.
        /// </summary>
        public MediaSourceState State
        {
            // Read without the lock. RaiseFrame and the control-frame methods read _State
            // directly, and only transitions are serialized.
            get { return _State; }
            private set
            {
                // OnPausedChange and OnStateChange handlers run while this lock is held. A handler
                // that waits on another thread which needs the state lock will therefore block.
                lock (_StateLock)
                {
                    if (_State != value)
                    {
                        // When leaving Started, the paused event fires before _State changes, so a
                        // handler that reads State there still sees Started.
                        if (_State == MediaSourceState.Started)
                        {
                            RaisePausedChange();
                        }

                        _State = value;

                        if (value == MediaSourceState.Started)
                        {
                            RaisePausedChange();
                        }

                        // Fires once per real change, with this cast to TSource, after the paused
                        // event.
                        VALMEBEX.IceLink.Action1<TSource> onStateChange = OnStateChange;
                        if (onStateChange != null)
                        {
                            onStateChange((TSource)((object)this));
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Occurs when the state of the media source changes.
        /// </summary>
        public event VALMEBEX.IceLink.Action1<TSource> OnStateChange;
        #endregion
        #endregion

        #region Start

        /// <summary>
        /// Starts the media source.
        /// </summary>
        public override VALMEBEX.IceLink.Future<object> Start()
        {
            return StartInternal(new VALMEBEX.IceLink.Promise<object>());
        }

        /// <summary>
        /// Checks the state and marks it Starting under the lock, so a second concurrent Start sees
        /// Starting and is rejected. DoStart then runs outside the lock.
        /// </summary>
        private VALMEBEX.IceLink.Future<object> StartInternal(VALMEBEX.IceLink.Promise<object> promise)
        {
            lock (_StateLock)
            {
                // New, Stopped and any other state fall through to the default branch and begin
                // starting. Started resolves immediately, and every in-between or destroyed state
                // is rejected.
                switch (State)
                {
                    case MediaSourceState.Starting:
                        promise.Reject(new System.Exception("A media source cannot be started while it is being started on a different thread."));
                        return promise;

                    case MediaSourceState.Started:
                        promise.Resolve(null);
                        return promise;

                    case MediaSourceState.Stopping:
                        promise.Reject(new System.Exception("A media source cannot be started while it is being stopped."));
                        return promise;

                    case MediaSourceState.Destroying:
                        promise.Reject(new System.Exception("A media source cannot be started while it is being destroyed."));
                        return promise;

                    case MediaSourceState.Destroyed:
                        promise.Reject(new System.Exception("A media source cannot be started while it is destroyed."));
                        return promise;

                    case MediaSourceState.New:
                    default:
                        {
                            State = MediaSourceState.Starting;
                            break;
                        }
                }
            }

            _log.Debug(string.Format("Media source ({0}) is being started.", Label));
            // A failed DoStart lands in Stopped even when the source was New, so a later Start is
            // still allowed.
            DoStart().Then(result =>
            {
                _log.Debug(string.Format("Media source ({0}) has been started.", Label));
                lock (_StateLock)
                {
                    // The state is set before the promise resolves, so code continuing from the
                    // promise sees Started.
                    State = MediaSourceState.Started;
                    promise.Resolve(result);
                }
            }, exception =>
            {
                _log.Debug(string.Format("Media source ({0}) could not be started.", Label));
                lock (_StateLock)
                {
                    State = MediaSourceState.Stopped;
                    promise.Reject(exception);
                }
            });
            return promise;
        }
        #endregion

        #region Stop

        /// <summary>
        /// Stops the media source.
        /// </summary>
        public override VALMEBEX.IceLink.Future<object> Stop()
        {
            return StopInternal(new VALMEBEX.IceLink.Promise<object>());
        }

        /// <summary>
        /// Only Started reaches the default branch and moves to Stopping. New and Stopped resolve
        /// as no-ops, and every other state is rejected.
        /// </summary>
        private VALMEBEX.IceLink.Future<object> StopInternal(VALMEBEX.IceLink.Promise<object> promise)
        {
            lock (_StateLock)
            {
                switch (State)
                {
                    case MediaSourceState.New:
                        promise.Resolve(null);
                        return promise;

                    case MediaSourceState.Starting:
                        promise.Reject(new System.Exception("A media source cannot be stopped while it is being started."));
                        return promise;

                    case MediaSourceState.Stopping:
                        promise.Reject(new System.Exception("A media source cannot be stopped while it is being stopped on a different thread."));
                        return promise;

                    case MediaSourceState.Stopped:
                        promise.Resolve(null);
                        return promise;

                    case MediaSourceState.Destroying:
                        promise.Reject(new System.Exception("A media source cannot be stopped while it is being destroyed."));
                        return promise;

                    case MediaSourceState.Destroyed:
                        promise.Reject(new System.Exception("A media source cannot be stopped while it is destroyed."));
                        return promise;

                    default:
                        {
                            State = MediaSourceState.Stopping;
                            break;
                        }
                }
            }

            _log.Debug(string.Format("Media source ({0}) is being stopped.", Label));
            // Calls that arrive after Stopping fail their first state check, so this loop blocks
            // the calling thread, polling every 10 ms, until calls already inside clear their
            // flags. Stop must therefore not be called on the same thread from inside those calls,
            // their handlers or DoProcessControlFrames, because the flag it waits on would never
            // clear.
            while (_RaisingFrame || _ProcessingControlFrames || _RaisingControlFrameResponses)
            {
                VALMEBEX.IceLink.ManagedThread.Sleep(10);
            }
            DoStop().Then(result =>
            {
                _log.Debug(string.Format("Media source ({0}) has been stopped.", Label));
                lock (_StateLock)
                {
                    State = MediaSourceState.Stopped;
                    promise.Resolve(result);
                }
            }, exception =>
            {
                _log.Debug(string.Format("Media source ({0}) could not be stopped.", Label));
                lock (_StateLock)
                {
                    // A failed DoStop returns the source to Started, so it stays usable and Stop
                    // can be retried.
                    State = MediaSourceState.Started;
                    promise.Reject(exception);
                }
            });
            return promise;
        }
        #endregion

        #region Destroy

        /// <summary>
        /// Destroys the media source.
        /// </summary>
        public bool Destroy()
        {
            // Synchronous, unlike Start and Stop. Only New and Stopped can be destroyed. Busy
            // states and Started throw, while an already destroyed source returns true.
            MediaSourceState oldState;
            lock (_StateLock)
            {
                switch (State)
                {
                    case MediaSourceState.Starting:
                        throw new System.Exception("A media source cannot be destroyed while it is being started.");

                    case MediaSourceState.Started:
                        throw new System.Exception("A media source cannot be destroyed while it is started. (Stop the media source first.)");

                    case MediaSourceState.Stopping:
                        throw new System.Exception("A media source cannot be destroyed while it is being stopped.");

                    case MediaSourceState.Destroying:
                        throw new System.Exception("A media source cannot be destroyed while it is being destroyed on a different thread.");

                    case MediaSourceState.Destroyed:
                        return true;

                    case MediaSourceState.New:
                    default:
                        {
                            // Remembered so that any failure below can restore New or Stopped.
                            oldState = State;
                            State = MediaSourceState.Destroying;
                            break;
                        }
                }
            }

            _log.Debug(string.Format("Media source ({0}) is being destroyed.", Label));
            try
            {
                // Order: subclass teardown, then the diagnostic timer, then the Destroyed state,
                // then the outputs collection. Any exception in this block is swallowed after a
                // debug log, the previous state is restored and false is returned.
                DoDestroy();
                if (_diagnosticTimer != null)
                {
                    _diagnosticTimer.Destroy();
                    _diagnosticTimer = null;
                }

                lock (_StateLock)
                {
                    State = MediaSourceState.Destroyed;
                }
                _Outputs.Destroy();
                _log.Debug(string.Format("Media source ({0}) has been destroyed.", Label));
                return true;
            }
            catch
            {
                lock (_StateLock)
                {
                    State = oldState;
                }
                _log.Debug(string.Format("Media source ({0}) could not be destroyed.", Label));
                return false;
            }
        }

        /// <summary>
        /// Hook for subclass cleanup. Throwing from it makes Destroy return false and keeps the old
        /// state.
        /// </summary>
        protected virtual void DoDestroy()
        {
        }
        #endregion

        #region RaiseFrame

        /// <summary>
        /// Called by subclasses for each produced frame. The state is checked once to gate setting
        /// _RaisingFrame and again after it is set, so a Stop that marked Stopping between the two
        /// checks makes this call skip delivery rather than race DoStop.
        /// </summary>
        protected virtual void RaiseFrame(TFrame frame)
        {
            if (_State == MediaSourceState.Started && !OutputDeactivated)
            {
                _RaisingFrame = true;
                // The tick counts every frame that passes the first check, including frames later
                // dropped for lack of outputs.
                if (_diagnosticTimer != null)
                {
                    _diagnosticTimer.AddTick();
                }
                try
                {
                    if (_State == MediaSourceState.Started && !OutputDeactivated)
                    {
                        //ensure buffers have a sourceId
                        var lastBuffer = frame.LastBuffer;
                        // Only the last buffer is stamped and muted; earlier buffers are left
                        // unchanged. A SourceId that is already set is kept.
                        if (lastBuffer != null)
                        {
                            if (string.IsNullOrEmpty(lastBuffer.SourceId))
                            {
                                lastBuffer.SourceId = Id;
                            }
                            if (OutputMuted)
                            {
                                lastBuffer.Mute();
                            }
                        }

                        //update synchronization source
                        if (OutputSynchronizationSource != -1)
                        {
                            frame.SynchronizationSource = OutputSynchronizationSource;
                        }

                        //raise event
                        VALMEBEX.IceLink.Action1<TFrame> onRaiseFrame = OnRaiseFrame;
                        if (onRaiseFrame != null)
                        {
                            onRaiseFrame(frame);
                        }
                        try
                        {
                            // Entries that cannot take the frame are nulled in place below, so the
                            // later loops only need to skip nulls.
                            TIInput[] outputs = Outputs;
                            if (outputs.Length != 0)
                            {
                                TFrame originalFrame = frame;
                                for (int ii = 0; ii < outputs.Length; ii++)
                                {
                                    TIInput output = outputs[ii];
                                    TFormat outputFormat = OutputFormat;
                                    // This filter is looser than OutputCanProcessFrame: bitrates
                                    // are ignored, and an injected format skips the compatibility
                                    // test but not the Disabled test. A null OutputFormat drops
                                    // every output.
                                    if (output.Disabled || outputFormat == null || (!outputFormat.IsInjected && !outputFormat.IsCompatible(output.InputFormat)))
                                    {
                                        outputs[ii] = null;
                                    }
                                }

                                int outputCount = 0;
                                for (int ii = 0; ii < outputs.Length; ii++)
                                {
                                    if (outputs[ii] != null)
                                    {
                                        outputCount++;
                                    }
                                }
                                
                                //multiple outputs
                                if (outputCount > 1)
                                {
                                    for (int ii = 0; ii < outputs.Length; ii++)
                                    {
                                        TIInput output = outputs[ii];
                                        if (output != null)
                                        {
                                            output.ProcessFrame(originalFrame.Clone());
                                        }
                                    }
                                }
                                //single output
                                else if (outputCount == 1)
                                {
                                    for (int ii = 0; ii < outputs.Length; ii++)
                                    {
                                        TIInput output = outputs[ii];
                                        if (output != null)
                                        {
                                            output.ProcessFrame(frame);
                                        }
                                    }
                                }
                                //0 outputs
                                else if (VALMEBEX.IceLink.Log.IsVerboseEnabled)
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
                            //raised event
                            VALMEBEX.IceLink.Action1<TFrame> onRaisedFrame = OnRaisedFrame;
                            if (onRaisedFrame != null)
                            {
                                onRaisedFrame(frame);
                            }
                        }
                    }
                }
                catch (System.Exception ex)
                {
                    // Errors are logged and never propagate to the subclass that raised the frame.
                    _log.Error(string.Format("Media source ({0}) could not raise frame.", Label), ex);                    
                }
                finally
                {
                    // Cleared in finally, so Stop's wait loop ends even after a failure.
                    _RaisingFrame = false;
                }
            }
        }
        #endregion

        #region ProcessControlFrames

        /// <summary>
        /// Process control frames.
        /// </summary>
        public void ProcessControlFrames(VALMEBEX.IceLink.MediaControlFrame[] controlFrames)
        {
            // Ignored unless Started. This uses the same double-check and in-flight flag as
            // RaiseFrame, and the event runs before the subclass hook.
            if (_State == MediaSourceState.Started)
            {
                _ProcessingControlFrames = true;

                try
                {
                    if (_State == MediaSourceState.Started)
                    {
                        VALMEBEX.IceLink.Action1<VALMEBEX.IceLink.MediaControlFrame[]> onProcessControlFrames = OnProcessControlFrames;
                        if (onProcessControlFrames != null)
                        {
                            onProcessControlFrames(controlFrames);
                        }

                        DoProcessControlFrames(controlFrames);
                    }
                }
                catch (System.Exception ex)
                {
                    _log.Error(string.Format("Media source ({0}) could not process control frames.", Label), ex);                    
                }
                finally
                {
                    _ProcessingControlFrames = false;
                }
            }
        }

        /// <summary>
        /// Subclass hook for incoming control frames. Exceptions are logged by
        /// ProcessControlFrames.
        /// </summary>
        protected virtual void DoProcessControlFrames(VALMEBEX.IceLink.MediaControlFrame[] controlFrames)
        {
        }
        #endregion

        #region RaiseControlFrameResponses

        /// <summary>
        /// Wraps one response in a one-element array.
        /// </summary>
        protected void RaiseControlFrameResponse(VALMEBEX.IceLink.MediaControlFrame controlFrameResponse)
        {
            RaiseControlFrameResponses(new VALMEBEX.IceLink.MediaControlFrame[] { controlFrameResponse });
        }

        /// <summary>
        /// Sends responses to every attached output that is not disabled. Format and bitrate are
        /// not checked here, unlike frame delivery.
        /// </summary>
        protected void RaiseControlFrameResponses(VALMEBEX.IceLink.MediaControlFrame[] controlFrameResponses)
        {
            if (_State == MediaSourceState.Started)
            {
                _RaisingControlFrameResponses = true;

                try
                {
                    if (_State == MediaSourceState.Started)
                    {
                        VALMEBEX.IceLink.Action1<VALMEBEX.IceLink.MediaControlFrame[]> onRaiseControlFrameResponses = OnRaiseControlFrameResponses;
                        if (onRaiseControlFrameResponses != null)
                        {
                            onRaiseControlFrameResponses(controlFrameResponses);
                        }

                        // An output that throws stops delivery to the outputs after it. The
                        // exception is logged below.
                        foreach (TIInput output in Outputs)
                        {
                            if (!output.Disabled)
                            {
                                output.ProcessControlFrameResponses(controlFrameResponses);
                            }
                        }
                    }
                }
                catch (System.Exception ex)
                {
                    _log.Error(string.Format("Media source ({0}) could not raise control frame responses.", Label), ex);                    
                }
                finally
                {
                    _RaisingControlFrameResponses = false;
                }
            }
        }
        #endregion

        #region Output

        /// <summary>
        /// Gets or sets the output. Any attached outputs are first removed.
        /// </summary>
        public TIInput Output
        {
            // Setting replaces everything: all current outputs are removed and unsubscribed first,
            // so a null value throws in AddOutput only after the old outputs are gone.
            get { return _Outputs.Value; }
            set
            {
                RemoveOutputs();
                AddOutput(value);
            }
        }
        #endregion

        #region Outputs

        /// <summary>
        /// Gets or sets the outputs. Any attached outputs are first removed.
        /// </summary>
        public TIInput[] Outputs
        {
            // As with Output, the removal happens first. A null array or an invalid entry throws
            // after that, and entries before the invalid one remain attached.
            get { return _Outputs.Values; }
            set
            {
                RemoveOutputs();
                AddOutputs(value);
            }
        }
        #endregion

        #region HasOutput

        /// <summary>
        /// Determines whether the media source has the specified output.
        /// </summary>
        public bool HasOutput(TIInput output)
        {
            // TIInput is class-constrained, so == here is reference equality.
            foreach (TIInput current in Outputs)
            {
                if (current == output)
                {
                    return true;
                }
            }
            return false;
        }
        #endregion

        #region AddOutput

        /// <summary>
        /// Adds the output.
        /// </summary>
        public void AddOutput(TIInput output)
        {
            if (output == null)
            {
                throw new System.Exception(string.Format("Cannot add null output to {0}.", Label));
            }

            // May throw before the collection is touched, so an incompatible output is never
            // attached.
            ValidateOutput(output);

            // The source subscribes to the output's disabled changes only when the collection
            // reports that it added the output, so a rejected add does not subscribe twice.
            if (_Outputs.Add(output))
            {
                output.OnDisabledChange += OutputDisabledChanged;
                // Recomputing here lets a first usable output enable the source and raise
                // OnDisabledChange.
                UpdateDisabled();
            }
        }
        #endregion

        #region AddOutputs

        /// <summary>
        /// Adds the outputs.
        /// </summary>
        public void AddOutputs(TIInput[] outputs)
        {
            if (outputs == null)
            {
                throw new System.Exception(string.Format("Cannot add null outputs to {0}.", Label));
            }

            // Outputs are added one at a time. An invalid entry throws and leaves the earlier ones
            // attached.
            foreach (TIInput output in outputs)
            {
                AddOutput(output);
            }
        }
        #endregion

        #region RemoveOutput

        /// <summary>
        /// Removes the output.
        /// </summary>
        public bool RemoveOutput(TIInput output)
        {
            if (output == null)
            {
                throw new System.Exception(string.Format("Cannot remove null output from {0}.", Label));
            }

            // The source unsubscribes only when the output was really removed. An output that is
            // not attached returns false with no side effects.
            if (_Outputs.Remove(output))
            {
                output.OnDisabledChange -= OutputDisabledChanged;
                UpdateDisabled();
                return true;
            }

            return false;
        }
        #endregion

        #region RemoveOutputs

        /// <summary>
        /// Removes the outputs..
        /// </summary>
        public void RemoveOutputs(TIInput[] outputs)
        {
            if (outputs == null)
            {
                throw new System.Exception(string.Format("Cannot remove null outputs from {0}.", Label));
            }

            foreach (TIInput output in outputs)
            {
                RemoveOutput(output);
            }
        }

        /// <summary>
        /// Removes the outputs..
        /// </summary>
        public void RemoveOutputs()
        {
            RemoveOutputs(Outputs);
        }
        #endregion

        #region ValidateOutput

        private void ValidateOutput(TIInput output)
        {
            // Stream outputs skip the check, and an output with a null input format also passes.
            // Otherwise an incompatible format throws with both formats and both labels in the
            // message.
            if (!((object)output is VALMEBEX.IceLink.Stream))
            {
                if (output.InputFormat != null && !output.InputFormat.IsCompatible(OutputFormat))
                {
                    throw new System.Exception("Input format [" + output.InputFormat.ToString() + "] of output (" + output.Label + ") is not compatible with output format [" + OutputFormat.ToString() + "] of self (" + Label + ").");
                }
            }
        }
        #endregion

        #region OutputDisabledChanged

        /// <summary>
        /// Subscribed to each attached output's OnDisabledChange, so an output that toggles its
        /// disabled flag makes this source re-evaluate its own.
        /// </summary>
        private void OutputDisabledChanged()
        {
            UpdateDisabled();
        }
        #endregion

        #region ProcessSdpMediaDescriptionFromOutput

        public VALMEBEX.IceLink.Error ProcessSdpMediaDescriptionFromOutput(VALMEBEX.IceLink.Sdp.MediaDescription mediaDescription, bool isOffer, bool isLocalDescription)
        {
            // The base hook returns null without examining the description; subclasses override
            // DoProcessSdpMediaDescription.
            return DoProcessSdpMediaDescription(mediaDescription, isOffer, isLocalDescription);
        }

        protected virtual VALMEBEX.IceLink.Error DoProcessSdpMediaDescription(VALMEBEX.IceLink.Sdp.MediaDescription mediaDescription, bool isOffer, bool isLocalDescription)
        {
            return null;
        }
        #endregion

        #region PipelineJsonFromOutput

        public string PipelineJsonFromOutput
        {
            get
            {
                // Describes only this source, without its outputs, for use when an output renders
                // its own upstream.
                return "{ " + PipelineJsonBase + " }";
            }
        }
        #endregion

        #region PipelineJson

        public string PipelineJson
        {
            get
            {
                // Adds an outputs array built from each output's PipelineJsonFromInput, so the
                // result nests down the whole downstream graph.
                return "{ " + PipelineJsonBase + ", " + PipelineJsonOutputs + " }";
            }
        }

        private string PipelineJsonBase
        {
            get
            {
                return PipelineJsonId + ", " + PipelineJsonLabel + ", " + PipelineJsonTag + ", " + PipelineJsonOutput;
            }
        }

        private string PipelineJsonId
        {
            get
            {
                // Values go through JsonSerializer.SerializeString, so they are written as quoted
                // JSON strings.
                return "\"id\": " + VALMEBEX.IceLink.JsonSerializer.SerializeString(Id);
            }
        }

        private string PipelineJsonLabel
        {
            get
            {
                return "\"label\": " + VALMEBEX.IceLink.JsonSerializer.SerializeString(Label);
            }
        }

        private string PipelineJsonTag
        {
            get
            {
                return "\"tag\": " + VALMEBEX.IceLink.JsonSerializer.SerializeString(Tag);
            }
        }

        private string PipelineJsonOutput
        {
            get
            {
                // A null format is written as the JSON literal null instead of a string.
                return "\"outputFormat\": " + (OutputFormat == null ? "null" : VALMEBEX.IceLink.JsonSerializer.SerializeString(OutputFormat.ToString()));
            }
        }

        private string PipelineJsonOutputs
        {
            get
            {
                var pipelines = new System.Collections.Generic.List<string>();
                foreach (TIInput output in Outputs)
                {
                    pipelines.Add(output.PipelineJsonFromInput);
                }
                // With no outputs this yields "outputs": [].
                return "\"outputs\": [" + string.Join(", ", pipelines.ToArray()) + "]";
            }
        }
        #endregion

        #region IncrementCcmSequenceNumber

        public void IncrementCcmSequenceNumber()
        {
        }
        #endregion

        #region GetCcmSequenceNumber

        public int GetCcmSequenceNumber()
        {
            return 0;
        }
        #endregion

        #region ProcessTrackStatsFromOutput

        public void ProcessTrackStatsFromOutput(VALMEBEX.IceLink.MediaTrackStats trackStats)
        {
            // An incoming true is kept. Otherwise the stats report muted only when this source is
            // enabled and muted. Example: Muted false, Disabled false and OutputMuted true gives
            // true, while a disabled source leaves it false. Reading Disabled here can raise
            // OnDisabledChange.
            trackStats.Muted = trackStats.Muted || (!Disabled && OutputMuted);
            // Only the Stopped state counts as stopped, so a New or Starting source reports false.
            trackStats.Stopped = State == MediaSourceState.Stopped;
            DoProcessTrackStatsFromOutput(trackStats);
        }

        protected virtual void DoProcessTrackStatsFromOutput(VALMEBEX.IceLink.MediaTrackStats trackStats)
        {
        }
        #endregion

        #region ProcessSourceStatsFromOutput

        public void ProcessSourceStatsFromOutput(VALMEBEX.IceLink.MediaSourceStats sourceStats)
        {
            // Identity fields are always overwritten with this source's values.
            sourceStats.Id = Id;
            sourceStats.Tag = Tag;
            sourceStats.Label = Label;
            sourceStats.Muted = sourceStats.Muted || (!Disabled && OutputMuted);
            // The input fields are set only when an input is selected; otherwise whatever the
            // stats object already held is kept.
            var input = Input;
            if (input != null)
            {
                sourceStats.InputId = input.Id;
                sourceStats.InputName = input.Name;
            }
            TFormat outputFormat = OutputFormat;
            if (outputFormat != null)
            {
                sourceStats.OutputFormat = outputFormat.Info;
            }

            DoProcessSourceStatsFromOutput(sourceStats);
        }

        protected virtual void DoProcessSourceStatsFromOutput(VALMEBEX.IceLink.MediaSourceStats sourceStats)
        {
        }
        #endregion

        #region OutputSynchronizationSource

        /// <summary>
        /// Gets or sets the synchronization source to be used for outgoing media.
        /// </summary>
        public long OutputSynchronizationSource
        {
            get { return _OutputSynchronizationSource; }
            set { _OutputSynchronizationSource = value; }
        }
        #endregion

        #region OutputDeactivated

        /// <summary>
        /// Gets or sets a value indicating whether the output is deactivated.
        /// </summary>
        public bool OutputDeactivated
        {
            get { return _OutputDeactivated; }
            set
            {
                // Every assignment reruns UpdateDisabled, even when the value is unchanged.
                // OnDisabledChange fires only if the result differs.
                _OutputDeactivated = value;
                UpdateDisabled();
            }
        }
        #endregion

        #region OverConstrained

        /// <summary>
        /// OverConstrained, OverConstrainedOutput and OverConstrainedBitrate all end at
        /// OverConstrainedOutputBitrate. Overriding an outer one does not change what the inner
        /// ones return.
        /// </summary>
        public virtual bool OverConstrained
        {
            get { return OverConstrainedOutput; }
        }

        public virtual bool OverConstrainedOutput
        {
            get { return OverConstrainedOutputBitrate; }
        }

        public virtual bool OverConstrainedBitrate
        {
            get { return OverConstrainedOutputBitrate; }
        }

        public bool OverConstrainedOutputBitrate
        {
            // Delegates to ConstraintUtility.OverConstrained with the current minimum and maximum
            // output bitrates.
            get { return VALMEBEX.IceLink.ConstraintUtility.OverConstrained(MinOutputBitrate, MaxOutputBitrate); }
        }
        #endregion

        #region MinOutputBitrate

        /// <summary>
        /// -1 means no lower bound, and OutputCanProcessFrame treats it that way.
        /// </summary>
        private int _MinOutputBitrate = -1;

        public virtual int MinOutputBitrate
        {
            get
            {
                return _MinOutputBitrate;
            }
            protected set
            {
                _MinOutputBitrate = value;
            }
        }
        #endregion

        #region MaxOutputBitrate

        /// <summary>
        /// -1 means no upper bound, and OutputCanProcessFrame treats it that way.
        /// </summary>
        private int _MaxOutputBitrate = -1;

        public virtual int MaxOutputBitrate
        {
            get
            {
                return _MaxOutputBitrate;
            }
            protected set
            {
                _MaxOutputBitrate = value;
            }
        }
        #endregion

        #region TargetOutputBitrate

        private int _TargetOutputBitrate = -1;

        public virtual int TargetOutputBitrate
        {
            get
            {
                // The stored target is kept as it was set and passed through
                // ConstraintUtility.Clamp with the current minimum and maximum on every read, so
                // changed bounds apply without rewriting it.
                return VALMEBEX.IceLink.ConstraintUtility.Clamp(_TargetOutputBitrate, MinOutputBitrate, MaxOutputBitrate);
            }
            protected set
            {
                _TargetOutputBitrate = value;
            }
        }
        #endregion

        #region MinOutputEncoding

        /// <summary>
        /// Each read builds a new EncodingInfo, so changing the returned object does not affect the
        /// source.
        /// </summary>
        public virtual VALMEBEX.IceLink.EncodingInfo MinOutputEncoding
        {
            get
            {
                return new VALMEBEX.IceLink.EncodingInfo
                {
                    SynchronizationSource = OutputSynchronizationSource,
                    Deactivated = OutputDeactivated,
                    Bitrate = MinOutputBitrate
                };
            }
            protected set
            {
                // Null reactivates the output and clears the minimum, leaving the synchronization
                // source unchanged. Otherwise Deactivated is always copied, and all three encoding
                // setters write the same OutputDeactivated, so the last one set wins.
                if (value == null)
                {
                    OutputDeactivated = false;
                    MinOutputBitrate = -1;
                }
                else
                {
                    if (OutputSynchronizationSource < 0)
                    {
                        OutputSynchronizationSource = value.SynchronizationSource;
                    }
                    OutputDeactivated = value.Deactivated;
                    MinOutputBitrate = value.Bitrate;
                }
            }
        }
        #endregion

        #region MaxOutputEncoding

        /// <summary>
        /// Same pattern as MinOutputEncoding, applied to the maximum bitrate.
        /// </summary>
        public virtual VALMEBEX.IceLink.EncodingInfo MaxOutputEncoding
        {
            get
            {
                return new VALMEBEX.IceLink.EncodingInfo
                {
                    SynchronizationSource = OutputSynchronizationSource,
                    Deactivated = OutputDeactivated,
                    Bitrate = MaxOutputBitrate
                };
            }
            protected set
            {
                if (value == null)
                {
                    OutputDeactivated = false;
                    MaxOutputBitrate = -1;
                }
                else
                {
                    if (OutputSynchronizationSource < 0)
                    {
                        OutputSynchronizationSource = value.SynchronizationSource;
                    }
                    OutputDeactivated = value.Deactivated;
                    MaxOutputBitrate = value.Bitrate;
                }
            }
        }
        #endregion

        #region TargetOutputEncoding

        /// <summary>
        /// Same pattern again. The getter reports the clamped target, while the setter stores the
        /// raw bitrate.
        /// </summary>
        public virtual VALMEBEX.IceLink.EncodingInfo TargetOutputEncoding
        {
            get
            {
                return new VALMEBEX.IceLink.EncodingInfo
                {
                    SynchronizationSource = OutputSynchronizationSource,
                    Deactivated = OutputDeactivated,
                    Bitrate = TargetOutputBitrate
                };
            }
            protected set
            {
                if (value == null)
                {
                    OutputDeactivated = false;
                    TargetOutputBitrate = -1;
                }
                else
                {
                    if (OutputSynchronizationSource < 0)
                    {
                        OutputSynchronizationSource = value.SynchronizationSource;
                    }
                    OutputDeactivated = value.Deactivated;
                    TargetOutputBitrate = value.Bitrate;
                }
            }
        }
        #endregion

        #region SystemDelay

        /// <summary>
        /// Gets the system delay.
        /// </summary>
        public long SystemDelay { get; protected set; }
        #endregion

        #region GetPipelineSystemDelay

        /// <summary>
        /// Follows only the first output whose input format is compatible, without checking
        /// Disabled, and adds that output's pipeline delay. Example: SystemDelay 20 and a first
        /// compatible output reporting 35 gives 55; with no compatible output the result is 20.
        /// </summary>
        public long GetPipelineSystemDelay(TFormat outputFormat)
        {
            foreach (TIInput output in Outputs)
            {
                TFormat inputFormat = output.InputFormat;
                if (inputFormat != null && inputFormat.IsCompatible(outputFormat))
                {
                    return SystemDelay + output.GetPipelineSystemDelay(outputFormat);
                }
            }
            return SystemDelay;
        }
        #endregion

        #region OutputMuted

        /// <summary>
        /// Gets or sets a value indicating whether this <see cref="MediaSource&lt;TFormat&gt;"/> output is muted.
        /// </summary>
        public bool OutputMuted { get; set; }
        #endregion

        #region OutputSynchronizable

        /// <summary>
        /// Gets a value indicating whether this <see cref="MediaSource&lt;TFormat&gt;"/> output is synchronizable.
        /// </summary>
        public bool OutputSynchronizable { get; protected set; }
        #endregion

        #region ToString

        public override string ToString()
        {
            // Returns Label, so logs and string concatenation show the source's label.
            return Label;
        }
        #endregion
    }
}
