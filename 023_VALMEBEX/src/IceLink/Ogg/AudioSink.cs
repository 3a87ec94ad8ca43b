using System.IO;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Ogg
{
    /// <summary>
    /// An Ogg audio sink.
    /// </summary>
    [ComVisible(true)]
    public class AudioSink : VALMEBEX.IceLink.AudioSink
    {
        private AudioRecorder _Recorder;

        /// <summary>
        /// Gets the path.
        /// </summary>
        /// <value>
        /// The path.
        /// </value>
        public string Path { get; private set; }

        /// <summary>
        /// The label of the audio sink.
        /// </summary>
        public override string Label
        {
            get
            {
                return "Ogg Audio Sink";
            }
        }

        /// <summary>
        /// Occurs when the file is opened.
        /// </summary>
        public event Action0 OnFileOpen;

        /// <summary>
        /// Occurs when the file is closed.
        /// </summary>
        public event Action0 OnFileClose;

        /// <summary>
        /// Gets the path of the file that is currently open, if any.
        /// </summary>
        public string OpenFilePath
        {
            get
            {
                // The field is read once so that a concurrent CloseRecorder setting it to null
                // cannot cause a null dereference between the check and the use.
                var recorder = _Recorder;
                return recorder != null ? recorder.OpenPath : null;
            }
        }

        /// <summary>
        /// Gets the base timestamp.
        /// </summary>
        public long BaseTimestamp { get; private set; }

        /// <summary>
        /// Gets the last timestamp.
        /// </summary>
        public long LastTimestamp { get; private set; }
        
        private readonly object _Locker = new object();

        /// <summary>
        /// Initializes a new instance of the <see cref="AudioSink" /> class.
        /// </summary>
        /// <param name="path">The path.</param>
        /// <param name="format">The format.</param>
        public AudioSink(string path, AudioFormat format)
            : base(format)
        {
            Initialize(path);
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="AudioSink" /> class.
        /// </summary>
        /// <param name="path">The path.</param>
        /// <param name="input">The input.</param>
        public AudioSink(string path, IAudioOutput input)
            : this(path, input.OutputFormat)
        {
            AddInput(input);
        }

        private void Initialize(string path)
        {
            Path = path;
            OnDisabledChange += AudioSink_OnDisabledChange;
        }

        /// <summary>
        /// A disabled sink closes its file, and the next frame processed after it is re-enabled
        /// opens a new recorder.
        /// </summary>
        private void AudioSink_OnDisabledChange()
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

        /// <summary>
        /// Processes the frame.
        /// </summary>
        /// <param name="frame">The frame.</param>
        /// <param name="inputBuffer">The input buffer.</param>
        protected override void DoProcessFrame(AudioFrame frame, AudioBuffer inputBuffer)
        {
            lock (_Locker)
            {
                if (!Disabled)
                {
                    // The file is opened lazily on the first frame, and BaseTimestamp comes from
                    // that frame.
                    if (_Recorder == null)
                    {
                        OpenRecorder(frame);
                    }
                    if (_Recorder.Opened)
                    {
                        // LastTimestamp advances only when the recorder accepts the write.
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

        /// <summary>
        /// OnFileClose is raised before the timestamps are reset and the file is closed, so
        /// handlers still see the final values and the open path.
        /// </summary>
        private void CloseRecorder()
        {
            var onFileClose = OnFileClose;
            if (onFileClose != null)
            {
                onFileClose();
            }
            BaseTimestamp = -1;
            LastTimestamp = -1;
            _Recorder.Close();
            _Recorder = null;
        }

        static ILog _Log = Log.GetLogger(typeof(AudioSink));
    }
}
