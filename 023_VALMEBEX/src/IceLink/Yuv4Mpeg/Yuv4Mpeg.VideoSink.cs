namespace VALMEBEX.IceLink.Yuv4Mpeg
{
    /// <summary>
    /// Represents a sink for video transmitted to a YUV4MPEG file.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class VideoSink : VALMEBEX.IceLink.VideoSink
    {
        private readonly object _Locker = new object();
        private VideoRecorder _Recorder;
        private static ILog _Log = Log.GetLogger(typeof(VideoSink));

        /// <summary>
        /// Path to the output file.
        /// </summary>
        public string Path
        {
            get;
            private set;
        }

        /// <summary>
        /// Label attached to the sink.
        /// </summary>
        public override string Label
        {
            get
            {
                return "YUV4MPEG Video Sink";
            }
        }

        /// <summary>
        /// Raised when a file is opened for recording.
        /// </summary>
        public event Action0 OnFileOpen;

        /// <summary>
        /// Raised when a file is closed for recording.
        /// </summary>
        public event Action0 OnFileClose;

        /// <summary>
        /// Opened file path.
        /// </summary>
        public string OpenFilePath
        {
            get
            {
                var recorder = _Recorder;
                return recorder == null ? null : recorder.OpenPath;
            }
        }

        /// <summary>
        /// Base timestamp of the file currently open for recording.
        /// </summary>
        public long BaseTimestamp
        {
            get;
            private set;
        }

        /// <summary>
        /// Last timestamp of the file currently open for recording.
        /// </summary>
        public long LastTimestamp
        {
            get;
            private set;
        }

        /// <summary>
        /// Create sink.
        /// </summary>
        /// <param name="path">Path to output YUV4MPEG file.</param>
        public VideoSink(string path) : base(VideoFormat.I420)
        {
            Initialize(path);
        }

        /// <summary>
        /// Create video sink and add input.
        /// </summary>
        /// <param name="path">Path to output YUV4MPEG file.</param>
        /// <param name="input">Video input.</param>
        public VideoSink(string path, IVideoOutput input) : this(path)
        {
            AddInput(input);
        }

        private void Initialize(string path)
        {
            Path = path;
            OnDisabledChange += new Action0(VideoSink_OnDisabledChange);
        }

        /// <summary>
        /// Disabling the sink closes the current file; the next frame after it is re-enabled opens
        /// the recorder again on the same Path.
        /// </summary>
        private void VideoSink_OnDisabledChange()
        {
            if (Disabled)
            {
                lock (_Locker)
                {
                    if(_Recorder != null)
                    {
                        CloseRecorder();
                    }
                }
            }
        }

        protected override void DoProcessFrame(VideoFrame frame, VideoBuffer inputBuffer)
        {
            lock (_Locker)
            {
                if (!Disabled)
                {
                    if (_Recorder == null)
                    {
                        // The file is opened lazily on the first frame, so BaseTimestamp is that
                        // frame's timestamp.
                        OpenRecorder(frame);
                    }
                    if (_Recorder.Opened)
                    {
                        if (_Recorder.Write(inputBuffer, frame.Timestamp))
                        {
                            LastTimestamp = frame.Timestamp;
                        }
                        else
                        {
                            // A failed write asks the sender for a keyframe through a PLI control
                            // frame.
                            RaiseControlFrame(new PliControlFrame());
                        }
                    }
                    else
                    {
                        _Log.Warn("Cannot record. Recorder is not ready.");
                    }
                }
            }
        }

        protected override void DoDestroy()
        {
            lock (_Locker)
            {
                if (_Recorder != null)
                {
                    CloseRecorder();
                }
            }
        }

        private void OpenRecorder(VideoFrame frame)
        {
            _Recorder = new VideoRecorder(Path);
            _Recorder.Open();
            BaseTimestamp = frame.Timestamp;
            LastTimestamp = frame.Timestamp;
            var onFileOpen = OnFileOpen;
            if (onFileOpen != null)
            {
                onFileOpen();
            }
        }

        private void CloseRecorder()
        {
            var onFileClose = OnFileClose;
            if (onFileClose != null)
            {
                onFileClose();
            }
            // -1 marks that no file is open; these are reset before Close so the values are
            // already cleared while the file is closing.
            BaseTimestamp = -1;
            LastTimestamp = -1;
            _Recorder.Close();
            _Recorder = null;
        }
    }
}
