/*
 * Specializes the generic synchronize queue for video, fixing the stream type and passing the
 * frame callback through.
 */
namespace VALMEBEX.IceLink
{
	internal class VideoSynchronizeQueue : SynchronizeQueue<VideoBuffer, VideoBufferCollection, VideoFormat, VideoFrame>
	{
		public VideoSynchronizeQueue(Action1<VideoFrame> raiseFrame)
			: base(StreamType.Video, raiseFrame)
		{
		}
	}
}
