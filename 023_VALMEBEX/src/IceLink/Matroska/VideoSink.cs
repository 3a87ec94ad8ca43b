using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Matroska
{
    /// <summary>
    /// Represents a Matroska video sink.
    /// </summary>
    [ComVisible(true)]
    public class VideoSink : VALMEBEX.IceLink.VideoSink
    {
        private static ILog _Log = Log.GetLogger(typeof(VideoSink));

        /// <summary>
        /// Occurs when the file is opened.
        /// </summary>
        public event Action0 OnFileOpen;

        /// <summary>
        /// Occurs when the file is closed.
        /// </summary>
        public event Action0 OnFileClose;

        private readonly object _Locker = new object();
        private VideoRecorder _Recorder;

        /// <summary>
        /// Gets the path to write to.
        /// </summary>
        public string Path
        {
            get;
            private set;
        }

        /// <summary>
        /// Gets the label.
        /// </summary>
        public override string Label
        {
            get { return "Matroska Video Sink"; }
        }

        /// <summary>
        /// Gets the currently open path being written to, if a file is open.
        /// </summary>
        public string OpenFilePath
        {
            get
            {
                var recorder = _Recorder;
                if (recorder != null)
                {
                    return recorder.OpenPath;
                }
                return null;
            }
        }

        /// <summary>
        /// Gets the base timestamp.
        /// </summary>
        public long BaseTimestamp
        {
            get;
            private set;
        }

        /// <summary>
        /// Gets the last timestamp.
        /// </summary>
        public long LastTimestamp
        {
            get;
            private set;
        }

        /// <summary>
        /// Creates a Matroska video sink.
        /// </summary>
        /// <param name="path">The path.</param>
        public VideoSink(string path)
        {
            Initialize(path);
        }

        /// <summary>
        /// Creates a Matroska video sink.
        /// </summary>
        public VideoSink(string path, VideoFormat format)
            : base(format)
        {
            Initialize(path);
        }

        /// <summary>
        /// Creates a Matroska video sink.
        /// </summary>
        public VideoSink(string path, IVideoOutput input)
            : this(path, input.OutputFormat)
        {
            AddInput(input);
        }

        private void Initialize(string path)
        {
            Path = path;
            OnDisabledChange += VideoSink_OnDisabledChange;
        }

        void VideoSink_OnDisabledChange()
        {
            if (Disabled)
            {
                // Disabling closes the open file under the same lock as frame processing, so no
                // write can run while it closes.
                lock (_Locker)
                {
                    if (_Recorder != null)
                    {
                        CloseRecorder();
                    }
                }
            }
        }

        /// <summary>
        /// Processes a frame.
        /// </summary>
        protected override void DoProcessFrame(VideoFrame frame, VideoBuffer inputBuffer)
        {
            lock (_Locker)
            {
                if (!Disabled)
                {
                    // The recorder is opened lazily on the first frame, and that frame's timestamp
                    // becomes BaseTimestamp.
                    if (_Recorder == null)
                    {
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
                            // A rejected write, such as one waiting for a key frame, requests a
                            // picture loss indication so the sender produces a key frame.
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

        /// <summary>
        /// Destroys this output.
        /// </summary>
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
            _Recorder = new VideoRecorder(Path, InputFormat);
            _Recorder.Open();

            BaseTimestamp = frame.Timestamp;
            LastTimestamp = frame.Timestamp;

            var fileOpen = OnFileOpen;
            if (fileOpen != null)
            {
                fileOpen();
            }
        }

        private void CloseRecorder()
        {
            // Listeners are told of the close before the recorder closes and the timestamps reset
            // to -1.
            var fileClose = OnFileClose;
            if (fileClose != null)
            {
                fileClose();
            }

            BaseTimestamp = -1;
            LastTimestamp = -1;

            _Recorder.Close();
            _Recorder = null;
        }
    }
}
