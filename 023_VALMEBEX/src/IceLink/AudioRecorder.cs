namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Represents a base audio recorder.
    /// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
    public abstract class AudioRecorder
        : MediaRecorder<AudioBuffer, AudioFormat>
    {
        /// <summary>
        /// Creates an audio recorder.
        /// </summary>
        /// <param name="path">Target path.</param>
        public AudioRecorder(string path)
            : base(path)
        {
        }
    }
}
