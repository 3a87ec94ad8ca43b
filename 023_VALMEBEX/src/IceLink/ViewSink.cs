using System;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Abstract base to all view-based sinks.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible (true)]public abstract class ViewSink<T> : VideoSink, IViewSink<T>
    {
        #region Fields

        /// <summary>
        /// Created lazily on the first frame and dropped on destroy, so a sink that never receives
        /// a frame never starts it.
        /// </summary>
        private ManagedStopwatch _Stopwatch;

        #endregion

        #region Properties

        /// <summary>
        /// Gets the view.
        /// </summary>
        public abstract T View
        {
            get;
        }
        
        /// <summary>
        /// Gets or sets the view scale.
        /// </summary>
        public abstract LayoutScale ViewScale
        {
            get;
            set;
        }
        
        /// <summary>
        /// Gets or sets the view mirror option.
        /// </summary>
        public abstract bool ViewMirror
        {
            get;
            set;
        }
        
        /// <summary>
        /// Renders the specified buffer.
        /// </summary>
        protected abstract void RenderBuffer(VideoBuffer inputBuffer);
        
        /// <summary>
        /// Determines whether or not this element is recording.
        /// </summary>
        public virtual Boolean IsRecording
        {
            get;
            set;
        }

        #endregion

        #region Constructors

        /// <summary>
        /// Create new sink with no input.
        /// </summary>
        public ViewSink() : base()
        {
        }
        
        /// <summary>
        /// Create new sink from a specific input format.
        /// </summary>
        public ViewSink(VideoFormat inputFormat) : base(inputFormat)
        {
        }
        
        /// <summary>
        /// Create new sink from a specific input.
        /// </summary>
        public ViewSink(IVideoOutput input) : base(input.OutputFormat)
        {
            // The base format comes from the input before it is attached; a null input throws
            // here.
            AddInput(input);
        }
        
        /// <summary>
        /// Create new sink from specific inputs.
        /// </summary>
        public ViewSink(IVideoOutput[] inputs) : base((inputs == null || inputs.Length == 0) ? null : inputs[0].OutputFormat)
        {
            AddInputs(inputs);
        }
        
        #endregion

        #region Methods

        /// <summary>
        /// Specifies the behavior to execute when a frame is receieved.
        /// </summary>
        protected override void DoProcessFrame(VideoFrame frame, VideoBuffer inputBuffer)
        {
            if (_Stopwatch == null)
            {
                _Stopwatch = new ManagedStopwatch();
                _Stopwatch.Start();
            }
            var buffer = inputBuffer;            
            RenderBuffer(buffer);
        }

        /// <summary>
        /// Specifies the behavior to execute when this component is disposed.
        /// </summary>
        protected override void DoDestroy()
        {
            if (_Stopwatch != null)
            {
                _Stopwatch.Stop();
                _Stopwatch = null;
            }
        }

        #endregion
    }
}
