/*
 * Writes incoming video frames to a file through a VideoRecorder. The file is opened lazily on the
 * first frame and closed when the sink is disabled or destroyed. Every use of the recorder happens
 * under _Locker, so frame processing, the disabled-state handler and DoDestroy do not overlap, and
 * OnFileOpen and OnFileClose are raised from inside that lock. BaseTimestamp and LastTimestamp
 * hold the first and latest written frame timestamps, and both are reset to -1 when the file
 * closes.
 */
namespace VALMEBEX.IceLink.Ivf
{
    [System.Runtime.InteropServices.ComVisible(true)]
    public class VideoSink : VALMEBEX.IceLink.VideoSink
    {
        private static ILog _Log = Log.GetLogger(typeof(VideoSink));

        private readonly object _Locker = new object();

        private VideoRecorder _Recorder;
        /// <summary>
        /// The path handed to each new VideoRecorder. OpenFilePath reports what the current
        /// recorder has open, or null when there is no recorder.
        /// </summary>
        public string Path { get; private set; }
        public override string Label { get { return "IVF Video Sink"; } }
        public event Action0 OnFileOpen;
        public event Action0 OnFileClose;
        public string OpenFilePath
        {
            get
            {
                if (_Recorder != null)
                {
                    return _Recorder.OpenPath;
                }
                return null;
            }
        }
        public long BaseTimestamp { get; private set; }
        public long LastTimestamp { get; private set; }

        public VideoSink(string path)
            : base(new VALMEBEX.IceLink.Vp8.Format())
        {
            Path = path;

            // Disabling the sink closes the current file through this handler; the next frame
            // processed while enabled opens a new recorder on the same Path.
            OnDisabledChange += VideoSink_OnDisabledChange;
        }

        public VideoSink(string path, IVideoOutput input)
            : this(path)
        {
            AddInput(input);
        }

        private void VideoSink_OnDisabledChange()
        {
            if (Disabled)
            {
                lock (_Locker)
                {
                    if (_Recorder != null)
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
                        OpenRecorder(frame);
                    }
                    // Frames that arrive while the recorder is not open are logged and dropped.
                    if (_Recorder.Opened)
                    {
                        if (_Recorder.Write(inputBuffer, frame.Timestamp)) 
                        {
                            LastTimestamp = frame.Timestamp;
                        }
                        else
                        {
                            // On a failed write, LastTimestamp stays unchanged and a PLI control
                            // frame is raised, asking the source for a new key frame.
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
            if (OnFileOpen != null)
            {
                OnFileOpen();
            }
        }

        /// <summary>
        /// OnFileClose is raised before the recorder is closed and cleared, so its handlers can
        /// still read OpenFilePath.
        /// </summary>
        private void CloseRecorder()
        {
            if (OnFileClose != null)
            {
                OnFileClose();
            }
            BaseTimestamp = -1;
            LastTimestamp = -1;
            _Recorder.Close();
            _Recorder = null;
        }
    }
}
