using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink {
    /// <summary>
    /// Captures video and encodes it to a file.
    /// </summary>
	[ComVisible(true)]
    public abstract class VideoRecorder : MediaRecorder<VideoBuffer, VideoFormat> {

        /// <summary>
        /// Creates a new media recorder.
        /// </summary>
        /// <param name="path">The file path.</param>
        public VideoRecorder(string path)
            : base(path) {
        }

    }
}
