using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// A video pipe that makes allowances for frame rate fluctuations.
	/// This pipe temporarily queues up video frames so that they
	/// can be processed at a consistent pace. Use this to smooth
	/// out a choppy video feed.
	/// </summary>
	[ComVisible(true)]
	public class JitterVideoPipe
		: VideoPipe
	{
		/// <summary>
		/// Frames are queued here and released later through RaiseFrame, so output pacing is set by
		/// the buffer rather than by arrival timing.
		/// </summary>
		private Jitter.Buffer<VideoFrame, VideoBuffer, VideoBufferCollection, VideoFormat> _Buffer;

		/// <summary> 
		/// Gets the label for this pipe. 
		/// </summary>
		public override string Label { get { return "Jitter Video Pipe"; } }

		/// <summary>
		/// Creates a new video pipe.
		/// </summary>
		/// <param name="format">The format for this pipe's input and output.</param>
		public JitterVideoPipe(VideoFormat format)
			: base(format, format)
		{
			// Built with the input clock rate so frame timestamps can be converted to time; with
			// no length set, the buffer keeps its own default length.
			_Buffer = new Jitter.Buffer<VideoFrame, VideoBuffer, VideoBufferCollection, VideoFormat>(InputFormat.ClockRate, RaiseFrame);
		}

		/// <summary>
		/// Creates a new video pipe.
		/// </summary>
		/// <param name="format">The format for this pipe's input and output.</param>
		/// <param name="length">The desired length of the jitter buffer, in milliseconds.</param>
		public JitterVideoPipe(VideoFormat format, int length)
			: base(format, format)
		{
			// Length is in milliseconds; a longer buffer absorbs more rate fluctuation at the cost
			// of added delay.
			_Buffer = new Jitter.Buffer<VideoFrame, VideoBuffer, VideoBufferCollection, VideoFormat>(InputFormat.ClockRate, RaiseFrame)
				{ Length = length };
		}

		/// <summary>
		/// You must implement this method to close opened resources.
		/// You should also dispose of the input buffer.
		/// </summary>
		protected override void DoDestroy()
		{
			_Buffer.Destroy();
		}

		/// <summary>
		/// You must implement this method to do the actual processing on
		/// incoming media frames. When you are finished processing the
		/// incoming data, you should call RaiseFrame if there is still 
		/// output data to pass. Otherwise you should return immediately when done.
		/// </summary>
		/// <param name="frame">The incoming frame.</param>
		/// <param name="inputBuffer">The underlying input buffer.</param>
		protected override void DoProcessFrame(VideoFrame frame, VideoBuffer inputBuffer)
		{
			// Frames are not raised here; the buffer raises them later through RaiseFrame, so
			// processing returns without producing output.
			_Buffer.Push(frame);
		}

		/// <summary>
		/// The buffer is constructed with RaiseFrame directly, so nothing in this class calls this
		/// method.
		/// </summary>
		private void OnPull(VideoFrame frame)
		{
			RaiseFrame(frame);
		}
	}
}
