using VALMEBEX.IceLink.Jitter;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// A pipe that buffers and orders packets.
    /// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public class JitterAudioPipe : AudioPipe
	{
        private Buffer<AudioFrame, AudioBuffer, AudioBufferCollection, AudioFormat> _Buffer;

        /// <summary>
        /// A label for this object.
        /// </summary>
        public override string Label
        {
            get
            {
                return "Jitter Audio Pipe";
            }
        }

        /// <summary>
        /// Creates a new pipe.
        /// </summary>
        public JitterAudioPipe(AudioFormat format)
            : base(format, format)
        {
            // The buffer is driven by the input clock rate and releases frames through RaiseFrame,
            // so frames leave the pipe in the order the buffer produces.
            _Buffer = new Buffer<AudioFrame, AudioBuffer, AudioBufferCollection, AudioFormat>(this.InputFormat.ClockRate, this.RaiseFrame);
        }

        /// <summary>
        /// Creates a new pipe with the specified buffer length.
        /// </summary>
        public JitterAudioPipe(AudioFormat format, int length)
            : base(format, format)
        {
            // Length overrides the buffer's default length, which the one-argument constructor
            // keeps.
            _Buffer = new Buffer<AudioFrame, AudioBuffer, AudioBufferCollection, AudioFormat>(this.InputFormat.ClockRate, this.RaiseFrame)
            {
                Length = length
            };
        }

        /// <summary>
        /// Cleans up any managed or unmanaged resources.
        /// </summary>
        protected override void DoDestroy()
        {
            _Buffer.Destroy();
        }

        /// <summary>
        /// Called whenever a new frame is available.
        /// </summary>
        /// <param name="frame">The frame.</param>
        /// <param name="inputBuffer">The current input buffer.</param>
        protected override void DoProcessFrame(AudioFrame frame, AudioBuffer inputBuffer)
        {
            // Frames are not raised here; they leave only when the buffer calls back into
            // RaiseFrame.
            _Buffer.Push(frame);
        }

        /// <summary>
        /// Nothing here wires this method to the buffer, which already calls RaiseFrame directly.
        /// </summary>
        private void OnPull(AudioFrame frame)
        {
            RaiseFrame(frame);
        }
	}
}
