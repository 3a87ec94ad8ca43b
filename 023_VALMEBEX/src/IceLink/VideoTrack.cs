using System;
using System.Collections.Generic;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// A video track, made up of connected video elements.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible (true)]public class VideoTrack : MediaTrack<IVideoOutput, IVideoOutputCollection, IVideoInput, IVideoInputCollection, IVideoElement, VideoSource, VideoSink, VideoPipe, VideoTrack, VideoBranch, VideoFrame, VideoBuffer, VideoBufferCollection, VideoFormat>, IVideoTrack, IMediaTrack
    {
        #region Fields

        /// <summary>
        /// The first raw-format input or output added becomes the single size probe; once either is
        /// set, no later element replaces it.
        /// </summary>
        private IVideoInput _RawSizeInput;
        private IVideoOutput _RawSizeOutput;
        /// <summary>
        /// At most one pending grab at a time; cleared before it is resolved so the frame resolves
        /// it exactly once.
        /// </summary>
        private Promise<VideoBuffer> _GrabFramePromise;
        private Size _Size = new Size(0, 0);
        private List<IVideoElement> _Elements = new List<IVideoElement>();
        private object _GrabFrameLock = new object();

        #endregion

        #region Events

        /// <summary>
        /// Raised when the size of the raw video changes.
        /// </summary>
        public event Action1<Size> OnSize;

        /// <summary>
        /// Raised with each raw buffer so a parent track can follow a branch's raw video when it
        /// has no raw probe of its own.
        /// </summary>
        internal event Action1<VideoBuffer> OnRawBuffer;

        #endregion

        #region Properties

        /// <summary>
        /// Gets the current size of the raw video.
        /// </summary>
        public Size Size
        {
            get
            {
                return _Size;
            }
        }

        /// <summary>
        /// Gets a label that identifies this class.
        /// </summary>
        public override string Label
        {
            get
            {
                return "Video Track";
            }
        }

        /// <summary>
        /// Gets the elements.
        /// </summary>
        public override IVideoElement[] Elements
        {
            get
            {
                return _Elements.ToArray();
            }
        }

        #endregion

        #region Constructors

        /// <summary>
        /// Creates a new empty track.
        /// </summary>
        public VideoTrack()
        {
            Initialize(null);
        }

        /// <summary>
        /// Creates a new track that branches into the specified tracks.
        /// </summary>
        public VideoTrack(VideoTrack[] tracks)
        {
            Initialize(tracks == null ? null : new VideoBranch(tracks));
        }

        /// <summary>
        /// Creates a new track starting with the specified element.
        /// </summary>
        public VideoTrack(IVideoElement element)
        {
            Initialize(element);
        }

        #endregion

        #region Methods

        private void Initialize(IVideoElement element)
        {
            if (element != null)
            {
                AddElement(element);
            }
        }

        /// <summary>
        /// Adds an element to this track.
        /// </summary>
        protected override void AddElement(IVideoElement element)
        {
            // A branch is not probed itself; instead this track listens to the raw buffers of each
            // child track.
            if (element is VideoBranch)
            {
                foreach (var track in ((VideoBranch)element).Tracks)
                {
                    track.OnRawBuffer += Track_OnRawBuffer;
                }
            }
            else
            {
                if (element is IVideoInput)
                {
                    var input = (IVideoInput)element;
                    var inputFormat = input.InputFormat;
                    // Only the first raw element wins, whether it is an input or an output,
                    // because both checks require both probe fields to be null.
                    if (inputFormat != null && inputFormat.IsRaw && _RawSizeInput == null && _RawSizeOutput == null)
                    {
                        _RawSizeInput = input;
                        _RawSizeInput.OnProcessFrame += RawSize_OnProcessFrame;
                    }
                }
                if (element is IVideoOutput)
                {
                    var output = (IVideoOutput)element;
                    var outputFormat = output.OutputFormat;
                    if (outputFormat != null && outputFormat.IsRaw && _RawSizeInput == null && _RawSizeOutput == null)
                    {
                        _RawSizeOutput = output;
                        _RawSizeOutput.OnRaiseFrame += RawSize_OnProcessFrame;
                    }
                }
            }
            // Start and stop events follow only a source that is the first element of the track; a
            // source added later is not watched.
            if (_Elements.Count == 0 && element is VideoSource)
            {
                ((VideoSource)element).OnStateChange += Source_OnStateChange;
            }
            _Elements.Add(element);
        }

        private void Source_OnStateChange(VideoSource source)
        {
            switch (source.State)
            {
                case MediaSourceState.Started:
                    RaiseOnStarted();
                    return;
                case MediaSourceState.Stopped:
                    RaiseOnStopped();
                    return;
            }
        }

        private void RawSize_OnProcessFrame(VideoFrame frame)
        {
            var buffer = frame.LastBuffer;
            RaiseRawBuffer(buffer);
            RaiseSize(buffer);
        }

        private void Track_OnRawBuffer(VideoBuffer rawBuffer)
        {
            // Buffers from branch tracks are used only when this track has no raw probe of its
            // own, so one track never reports two size streams.
            if (_RawSizeInput == null && _RawSizeOutput == null)
            {
                RaiseRawBuffer(rawBuffer);
                RaiseSize(rawBuffer);
            }
        }

        private void RaiseRawBuffer(VideoBuffer rawBuffer)
        {
            if (rawBuffer != null)
            {
                // Unlocked check avoids taking the lock on every frame; the check is repeated
                // under the lock so two frames racing cannot both take the promise.
                if (_GrabFramePromise != null)
                {
                    Promise<VideoBuffer> promise = null;
                    lock (_GrabFrameLock)
                    {
                        if (_GrabFramePromise != null)
                        {
                            promise = _GrabFramePromise;
                            _GrabFramePromise = null;
                        }
                    }
                    if (promise != null)
                    {
                        // Resolved outside the lock so continuations cannot block other frames or
                        // a new grab.
                        promise.Resolve(rawBuffer);
                    }
                }
                var onRawBuffer = OnRawBuffer;
                if (onRawBuffer != null)
                {
                    onRawBuffer(rawBuffer);
                }
            }
        }

        private void RaiseSize(VideoBuffer rawBuffer)
        {
            if (rawBuffer != null)
            {
                // Size is updated on every raw buffer, and OnSize fires even if the dimensions did
                // not change.
                _Size = new Size(rawBuffer.Width, rawBuffer.Height);
                var onSize = OnSize;
                if (onSize != null)
                {
                    onSize(_Size);
                }
            }
        }

        /// <summary>
        /// Grabs the next raw frame that passes through this track.
        /// </summary>
        public Future<VideoBuffer> GrabFrame()
        {
            // A second call while one is pending gets a rejected future rather than sharing the
            // pending one.
            var promise = new Promise<VideoBuffer>();
            lock (_GrabFrameLock)
            {
                if (_GrabFramePromise == null)
                {
                    _GrabFramePromise = promise;
                }
                else
                {
                    promise.Reject(new Exception("Please wait for the previous frame to be grabbed before attempting another."));
                }
            }
            return promise;
        }

        /// <summary>
        /// Creates an array from a list of outputs.
        /// </summary>
        protected override IVideoOutput[] ArrayFromOutputs(List<IVideoOutput> outputs)
        {
            return outputs.ToArray();
        }

        /// <summary>
        /// Creates an array from a list of inputs.
        /// </summary>
        protected override IVideoInput[] ArrayFromInputs(List<IVideoInput> inputs)
        {
            return inputs.ToArray();
        }

        /// <summary>
        /// Creates an array from a list of sinks.
        /// </summary>
        protected override VideoSink[] ArrayFromSinks(List<VideoSink> sinks)
        {
            return sinks.ToArray();
        }

        /// <summary>
        /// Creates a branch from an array of tracks.
        /// </summary>
        protected override VideoBranch BranchFromTracks(VideoTrack[] tracks)
        {
            return new VideoBranch(tracks);
        }

        /// <summary>
        /// Determines whether the element is a branch.
        /// </summary>
        protected override bool IsBranch(IVideoElement element)
        {
            return element is VideoBranch;
        }

        /// <summary>
        /// Determines whether the element is a source.
        /// </summary>
        protected override bool IsSource(IVideoElement element)
        {
            return element is VideoSource;
        }

        /// <summary>
        /// Determines whether the element is a pipe.
        /// </summary>
        protected override bool IsPipe(IVideoElement element)
        {
            return element is VideoPipe;
        }

        /// <summary>
        /// Determines whether the element is a sink.
        /// </summary>
        protected override bool IsSink(IVideoElement element)
        {
            return element is VideoSink;
        }

        /// <summary>
        /// Determines whether the element is a stream.
        /// </summary>
        protected override bool IsStream(IVideoElement element)
        {
            return element is VideoStream;
        }

        /// <summary>
        /// Determines whether the element is an input.
        /// </summary>
        protected override bool IsInput(IVideoElement element)
        {
            return element is IVideoInput;
        }

        /// <summary>
        /// Determines whether the element is an output.
        /// </summary>
        protected override bool IsOutput(IVideoElement element)
        {
            return element is IVideoOutput;
        }

        #endregion
    }
}
