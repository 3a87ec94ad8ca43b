namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Returns jitter configuration.
    /// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public class JitterConfig
    {
		/// <summary>
		/// Starts at 100. The unit is not set here and is up to the code that reads it.
		/// </summary>
		private int _BufferLength = 100;

        /// <summary>
        /// Whether to disable buffering.
        /// </summary>
        public bool DisableBuffering
        {
            get;
            set;
        }

        /// <summary>
        /// The length of the buffer.
        /// </summary>
		public int BufferLength
        {
            get
            {
                return _BufferLength;
            }
            set
            {
                // Negative lengths are clamped to 0, e.g. -20 is stored as 0.
                _BufferLength = MathAssistant.Max(value, 0);
            }
        }

        /// <summary>
        /// Creates new jitter configuration.
        /// </summary>
        public JitterConfig()
            : base()
        {
        }

        /// <summary>
        /// Creates new jitter configuration.
        /// </summary>
        public JitterConfig(int bufferLength)
            : base()
        {
            // Goes through the setter so a negative argument is clamped too.
            this.BufferLength = bufferLength;
        }
	}
}
