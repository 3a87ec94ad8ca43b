using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Synchronizes a stream of video buffers.
    /// </summary>
    [ComVisible(true)]
    public class VideoSynchronizer : VideoPipe, ISynchronizer
    {
        /// <summary>
        /// Every property below just forwards to this queue. The queue is created in the
        /// constructor and is never null after that.
        /// </summary>
        private VideoSynchronizeQueue _Queue;

        /// <summary>
        /// Gets the label for debugging purposes.
        /// </summary>
        public override string Label
        {
            get { return "Video Synchronizer"; }
        }

        /// <summary>
        /// Gets or sets the maximum delay.
        /// </summary>
        public int MaxDelay
        {
            get { return _Queue.MaxDelay; }
            set { _Queue.MaxDelay = value; }
        }

        /// <summary>
        /// The maximum amount of data in the queue.
        /// </summary>
        public long MaxData
        {
            get { return _Queue.MaxData; }
            set { _Queue.MaxData = value; }
        }

        /// <summary>
        /// Gets the queue count.
        /// </summary>
        public int QueueCount
        {
            get { return _Queue.Count; }
        }

        /// <summary>
        /// Whether the synchronizer is active.
        /// </summary>
        public bool Active
        {
            get { return _Queue.Active; }
        }

        /// <summary>
        /// Gets the head system timestamp.
        /// </summary>
        public long HeadSystemTimestamp
        {
            get { return _Queue.HeadSystemTimestamp; }
        }

        /// <summary>
        /// Whether the synchronizer is the master.
        /// </summary>
        public bool Master
        {
            get { return _Queue.Master; }
        }

        /// <summary>
        /// Gets the slaves.
        /// </summary>
        public ISynchronizer[] Slaves
        {
            get { return _Queue.Slaves; }
        }

        /// <summary>
        /// Gets or sets the master system timestamp.
        /// </summary>
        public long MasterSystemTimestamp
        {
            get { return _Queue.MasterSystemTimestamp; }
            set { _Queue.MasterSystemTimestamp = value; }
        }
        
        /// <summary>
        /// Constructs an instance of video synchronizer.
        /// </summary>
        /// <param name="format">The format.</param>
        public VideoSynchronizer(VideoFormat format) :
            base(format.Clone(), format.Clone())
        {
            // The queue emits frames through RaiseFrame, so frames leave this pipe only when the
            // queue releases them.
            _Queue = new VideoSynchronizeQueue(RaiseFrame);
        }

        /// <summary>
        /// Activates the synchronizer.
        /// </summary>
        /// <param name="master">Whether this synchronizer is the master.</param>
        /// <param name="slaves">The slaves.</param>
        public void Activate(bool master, ISynchronizer[] slaves)
        {
            _Queue.Activate(master, slaves);
        }

        /// <summary>
        /// Processes a frame.
        /// </summary>
        /// <param name="frame">The frame.</param>
        /// <param name="inputBuffer">The input buffer.</param>
        protected override void DoProcessFrame(VideoFrame frame, VideoBuffer inputBuffer)
        {
            // The pipeline delay for the buffer's format is passed on, so the queue can align its
            // release time with other synchronizers.
            _Queue.ProcessFrame(frame, GetPipelineSystemDelay(inputBuffer.Format));
        }

        /// <summary>
        /// Destroys the synchronizer.
        /// </summary>
        protected override void DoDestroy()
        {
            // Destroying the queue releases any frames it still holds.
            _Queue.Destroy();
        }
    }
}
