namespace VALMEBEX.IceLink.Wave
{
    /// <summary>
    /// Represents a sink for audio transmitted to a WAVE output file.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class AudioSink : VALMEBEX.IceLink.AudioSink
    {
        private readonly object _Locker = new object();
        private AudioRecorder _Recorder;
        private static ILog _Log = Log.GetLogger(typeof(AudioSink));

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
                return "WAVE Audio Sink";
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
        /// <param name="path">Path to output WAVE file.</param>
        /// <param name="format">Format to record (e.g. <see cref="VALMEBEX.IceLink.AudioFormat.Pcm16"/>).</param>
        public AudioSink(string path, AudioFormat format) : base(format)
        {
            Initialize(path);
        }

        /// <summary>
        /// Create sink and add an input.
        /// </summary>
        /// <param name="path">Path to output WAVE file.</param>
        /// <param name="input">Audio input.</param>
        public AudioSink(string path, IAudioOutput input) : this(path, input.OutputFormat)
        {
            AddInput(input);
        }

        private void Initialize(string path)
        {
            Path = path;
            OnDisabledChange += new Action0(AudioSink_OnDisabledChange);
        }

        /// <summary>
        /// Disabling the sink closes the current file; the next frame after it is re-enabled
        /// reopens a recorder on the same Path.
        /// </summary>
        private void AudioSink_OnDisabledChange()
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

        protected override void DoProcessFrame(AudioFrame frame, AudioBuffer inputBuffer)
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

        private void OpenRecorder(AudioFrame frame)
        {
            // The recorder is built from the sink's InputFormat, so an unsupported codec throws
            // here, on the first frame.
            _Recorder = new AudioRecorder(Path, InputFormat);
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
            // -1 marks that no file is open; these are reset before the recorder is closed and
            // released.
            BaseTimestamp = -1;
            LastTimestamp = -1;
            _Recorder.Close();
            _Recorder = null;
        }
    }
}
