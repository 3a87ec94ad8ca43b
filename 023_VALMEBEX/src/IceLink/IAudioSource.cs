/*
 * Audio source contract: binds the generic source interfaces to audio frame, buffer and format
 * types and adds a read-only audio configuration.
 */
namespace VALMEBEX.IceLink
{
    [System.Runtime.InteropServices.ComVisible(true)]
    public interface IAudioSource : IElement, IAudioElement, IMediaElement, IMediaSource<IAudioSource, IAudioSink, AudioFrame, AudioBuffer, AudioBufferCollection, AudioFormat>, ISource<IAudioSource, IAudioSink, AudioFrame, AudioBuffer, AudioBufferCollection, AudioFormat>
    {
        /// <summary>
        /// The configuration.
        /// </summary>
        AudioConfig Config
        {
            get;
        }

    }
}
