namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Abstract base class for acoustic echo cancellation (AEC) pipes.
    /// Audio input is audio output minus sound coming from a speaker.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public abstract class AecPipe : AudioPipe
    {
        private IAudioInput _Speaker;

        protected abstract void ProcessSpeakerFrame(AudioFrame frame);

        /// <summary>
        /// Initializes a new instance of the AecPipe class with a specified format.
        /// </summary>
        /// <param name="format">The desired format.</param>
        public AecPipe(AudioFormat format)
            : base(format.Clone(), format.Clone())
        {
        }

        /// <summary>
        /// Gets or sets the speaker.
        /// </summary>
        public IAudioInput Speaker
        {
            get
            {
                return _Speaker;
            }
            set
            {
                if (_Speaker != value)
                {
                    if (_Speaker != null)
                    {
                        _Speaker.OnProcessFrame -= Speaker_ProcessFrame;
                    }
                    _Speaker = value;
                    if (_Speaker != null)
                    {
                        _Speaker.OnProcessFrame += Speaker_ProcessFrame;
                    }
                }
            }
        }

        /// <summary>
        /// Called when the pipe is destroyed.
        /// </summary>
        protected override void DoDestroy()
        {
            if (_Speaker != null)
            {
                _Speaker.OnProcessFrame -= Speaker_ProcessFrame;
                _Speaker = null;
            }
        }

        private void Speaker_ProcessFrame(AudioFrame frame)
        {
            ProcessSpeakerFrame(frame);
        }
    }
}
