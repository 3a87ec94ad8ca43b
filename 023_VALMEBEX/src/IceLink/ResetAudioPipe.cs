using System;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Resets Audio information in a frame.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class ResetAudioPipe : AudioPipe
    {
        #region Properties

        /// <summary>
        /// Gets a textual label for diagnostic purposes.
        /// </summary>
        public override string Label
        {
            get { return String.Format("Reset Audio Pipe ({0})", OutputFormat.FullName); }
        }

        #endregion

        #region Constructors

        /// <summary>
        /// Creates a new reset audio pipe.
        /// </summary>
        /// <param name="format">The format.</param>
        public ResetAudioPipe(AudioFormat format)
            : base(format, format)
        {
        }

        #endregion

        #region Methods

        /// <summary>
        /// Passes on a clone of the frame that keeps only its last buffer, so buffers added by
        /// earlier pipes are dropped downstream. Buffers are removed from the clone, not from the
        /// incoming frame.
        /// </summary>
        protected override void DoProcessFrame(AudioFrame frame, AudioBuffer inputBuffer)
        {
            // Read before RemoveBuffers, which would otherwise leave nothing to re-add. A frame
            // with no buffers is forwarded with none.
            AudioBuffer originalBuffer = frame.LastBuffer;
            frame = frame.Clone();
            frame.RemoveBuffers();
            if (originalBuffer != null) frame.AddBuffer(originalBuffer);
            RaiseFrame(frame);
        }

        protected override void DoProcessControlFrames(MediaControlFrame[] controlFrames)
        {
            // no-op
        }

        protected override void DoDestroy()
        {
            // no-op
        }
        #endregion
    }
}
