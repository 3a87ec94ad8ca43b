/*
 * Binds the generic synchronize queue to audio buffers, formats and frames, passing the audio
 * stream type and frame callback to its base.
 */
namespace VALMEBEX.IceLink
{
	internal class AudioSynchronizeQueue : SynchronizeQueue<AudioBuffer, AudioBufferCollection,
		AudioFormat, AudioFrame>
    {
        public AudioSynchronizeQueue(Action1<AudioFrame> raiseFrame)
            : base(StreamType.Audio, raiseFrame)
        {
        }
    }
}
