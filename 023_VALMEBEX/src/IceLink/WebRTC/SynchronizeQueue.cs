/*
 * Holds back the frames of one slave stream until a master stream has reached their timestamp, so
 * that slaves are released in step with the master. The master queue raises each of its frames at
 * once and writes its position into every slave's MasterSystemTimestamp setter. That setter moves
 * all queued frames stamped at or before the position into a dispatch queue, which raises and
 * frees them. Slaves bound their input queue by byte footprint and by delay from head to newest
 * frame, dropping the oldest frames first. Activate must run before queuing starts, and Destroy
 * uses volatile busy flags to wait for releases and discards already in progress.
 */
using System;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// A manager of queued synchronization.
    /// </summary>
    /// <typeparam name="TBuffer">The buffer type.</typeparam>
    /// <typeparam name="TBufferCollection">The buffer collection type.</typeparam>
    /// <typeparam name="TFormat">The media format type.</typeparam>
    /// <typeparam name="TFrame">The frame type.</typeparam>
    internal class SynchronizeQueue<TBuffer, TBufferCollection, TFormat, TFrame> : ISynchronizer
        where TBuffer : MediaBuffer<TFormat, TBuffer>
        where TBufferCollection : MediaBufferCollection<TBuffer, TBufferCollection, TFormat>
        where TFormat : MediaFormat<TFormat>
        where TFrame : MediaFrame<TBuffer, TBufferCollection, TFormat, TFrame>
    {
        private static ILog _log = Log.GetLogger(typeof(SynchronizeQueue<,,,>));
        private Action1<TFrame> _RaiseFrame;
        /// <summary>
        /// -1 means no master position has arrived yet; while it stays -1, TryRaiseInputFrame
        /// releases nothing.
        /// </summary>
        private long _MasterSystemTimestamp = -1;
        private bool _Active;
        /// <summary>
        /// Holds kept slave frames in arrival order; both release and discard always take the head.
        /// </summary>
        private ManagedConcurrentQueue<TFrame> _InputQueue = new ManagedConcurrentQueue<TFrame>();
        /// <summary>
        /// These flags mark a release driven by the master's setter, a release from this queue's
        /// own ProcessFrame, and a discard in progress; Destroy waits until all three are false
        /// before draining.
        /// </summary>
        private volatile bool _MasterReleasing;
        private volatile bool _SelfReleasing;
        private volatile bool _Discarding;
        private volatile bool _Destroying;
        /// <summary>
        /// Running total of the footprints of frames in the input queue, compared with MaxData.
        /// </summary>
        private AtomicLong _InputQueueFootprint = new AtomicLong();
        /// <summary>
        /// Only Activate creates this, and only for a slave; every frame handed to it must carry a
        /// Keep, because its handler frees each frame it raises.
        /// </summary>
        private DispatchQueue<TFrame> _OutputQueue;

        /// <summary>
        /// The maximum allowed stream buffer delay, in milliseconds.
        /// If exceeded, old frames will be discarded.
        /// </summary>
        public int MaxDelay { get; set; }

        /// <summary>
        /// The maximum allowed stream buffer data, in bytes.
        /// If exceeded, old frames will be discarded.
        /// </summary>
        public long MaxData { get; set; }

        /// <summary>
        /// The number of frames currently queued.
        /// </summary>
        public int Count
        {
            get { return _InputQueue.Count; }
        }

        /// <summary>
        /// The stream type.
        /// </summary>
        public StreamType Type { get; private set; }

        /// <summary>
        /// Whether synchronization is active.
        /// </summary>
        public bool Active
        {
            get { return _Active; }
        }

        /// <summary>
        /// Whether the queue is the master.
        /// </summary>
        public bool Master { get; private set; }

        /// <summary>
        /// The slave queues.
        /// </summary>
        public ISynchronizer[] Slaves { get; private set; }

        /// <summary>
        /// The master's current system timestamp.
        /// </summary>
        public long MasterSystemTimestamp
        {
            get { return _MasterSystemTimestamp; }
            set
            {
                // The loop releases queued frames one at a time until the head is past the new
                // position or the queue is empty.
                _MasterSystemTimestamp = value;
                while (TryRaiseInputFrame(true)) ;
            }
        }

        /// <summary>
        /// The queue head's current system timestamp.
        /// </summary>
        public long HeadSystemTimestamp
        {
            get
            {
                TFrame frame = default(TFrame);
                if (_InputQueue.TryPeek(out frame))
                {
                    return frame.SystemTimestamp;
                }
                // -1 stands for an empty queue; callers read it as having no head.
                return -1;
            }
        }

        /// <summary>
        /// Creates a new synchronize queue.
        /// </summary>
        /// <param name="type">The stream type.</param>
        /// <param name="raiseFrame">The action to perform when a frame is released.</param>
        public SynchronizeQueue(StreamType type, Action1<TFrame> raiseFrame)
        {
            Type = type;
            _RaiseFrame = raiseFrame;

            // Five-second default delay bound; a MaxData of zero turns the byte bound off, since
            // MaybeDiscardOldData checks it only when positive.
            MaxDelay = 5000;
            MaxData = 0;
        }

        /// <summary>
        /// Activates this object.
        /// </summary>
        /// <param name="master">Whether this object is the master.</param>
        /// <param name="slaves">Slave queues.</param>
        public void Activate(bool master, ISynchronizer[] slaves)
        {
            // A master only records its slaves and gets no output queue, because ProcessFrame
            // raises its frames directly.
            if (master)
            {
                Slaves = slaves;
                Master = true;
            }
            else
            {
                _OutputQueue = new DispatchQueue<TFrame>((TFrame frame) =>
                {
                    try
                    {
                        _RaiseFrame(frame);
                    }
                    finally
                    {
                        // Free runs even if the raise action throws, so the Keep taken on entry is
                        // always released.
                        frame.Free();
                    }
                });
            }
            // Until this is set, ProcessFrame raises every frame directly with no queuing.
            _Active = true;
        }

        private bool TryDiscardInputFrame()
        {
            if (!_Destroying)
            {
                // The flag is set before _Destroying is read again, so either this call sees the
                // destroy and stops, or Destroy waits for the flag to clear before it drains the
                // queue.
                _Discarding = true;
                try
                {
                    if (!_Destroying)
                    {
                        TFrame frame = default(TFrame);
                        if (_InputQueue.TryDequeue(out frame))
                        {
                            try
                            {
                                _InputQueueFootprint.Subtract(frame.Footprint);
                                return true;
                            }
                            finally
                            {
                                frame.Free();
                            }
                        }
                    }
                }
                finally
                {
                    _Discarding = false;
                }
            }
            return false;
        }

        private bool TryRaiseInputFrame(bool master)
        {
            if (!_Destroying)
            {
                if (master)
                {
                    // Same double check as in TryDiscardInputFrame, with a separate flag per
                    // caller, so a master-driven release and a self release can overlap without
                    // clearing each other's mark.
                    _MasterReleasing = true;
                }
                else
                {
                    _SelfReleasing = true;
                }
                try
                {
                    if (!_Destroying)
                    {
                        long masterSystemTimestamp = MasterSystemTimestamp;
                        // Example: with the master at 1000, a head at 1000 is released and a head
                        // at 1001 stays. An empty queue gives -1, which passes this test, but
                        // TryDequeue then fails and the loop ends.
                        if (masterSystemTimestamp != -1 && HeadSystemTimestamp <= masterSystemTimestamp)
                        {
                            TFrame frame = default(TFrame);
                            if (_InputQueue.TryDequeue(out frame))
                            {
                                _InputQueueFootprint.Subtract(frame.Footprint);
                                // The frame keeps its Keep here; the dispatch queue's handler
                                // raises it and then frees it.
                                _OutputQueue.Enqueue(frame);
                                return true;
                            }
                        }
                    }
                }
                finally
                {
                    if (master)
                    {
                        _MasterReleasing = false;
                    }
                    else
                    {
                        _SelfReleasing = false;
                    }
                }
            }
            return false;
        }

        private long DataAfterAddingFootprint(int footprint)
        {
            return _InputQueueFootprint.Value + footprint;
        }

        private int DelayAfterAddingSystemTimestamp(long systemTimestamp)
        {
            long headSystemTimestamp = HeadSystemTimestamp;
            if (headSystemTimestamp == -1)
            {
                return 0;
            }
            // Delay runs from the oldest queued frame to the new one in whole milliseconds, with
            // the division truncating toward zero.
            return (int)((systemTimestamp - headSystemTimestamp) / Constants.TicksPerMillisecond);
        }

        /// <summary>
        /// Processes a media frame.
        /// </summary>
        /// <param name="frame">The frame to synchronize.</param>
        /// <param name="systemDelay">The duration of the frame as a number of system timestamp, to be subtracted from current timestamp.</param>
        public void ProcessFrame(TFrame frame, long systemDelay)
        {
            if (_Active)
            {
                // This adjusted value, not the raw frame timestamp, is what the master publishes
                // and what slaves queue against.
                long systemTimestamp = frame.SystemTimestamp - systemDelay;

                // master
                if (Master)
                {
                    // The master frame is raised before its position is published, so slave frames
                    // up to that position go to their dispatch queues only after this raise
                    // returns.
                    _RaiseFrame(frame);
                    _MasterSystemTimestamp = systemTimestamp;
                    foreach (ISynchronizer slave in Slaves)
                    {
                        // Each slave's setter drains that slave's queue on this thread.
                        slave.MasterSystemTimestamp = MasterSystemTimestamp;
                    }
                }
                // slave
                else
                {
                    // Frames that are unsynchronized or carry no timestamp skip the input queue
                    // and go straight to output, so the master never holds them back.
                    if (frame.Synchronized && systemTimestamp != -1)
                    {
                        // Limits are enforced before the new footprint is added, so they are
                        // measured as if the new frame were already queued.
                        MaybeDiscardOldData(frame.Footprint, systemTimestamp);
                        _InputQueueFootprint.Add(frame.Footprint);
                        // Keep holds the frame past the caller's use. The Free in the output
                        // handler, in TryDiscardInputFrame or in Destroy releases it.
                        _InputQueue.Enqueue(frame.Keep());
                        while (TryRaiseInputFrame(false)) ;
                    }
                    else
                    {
                        // The Keep is needed here too, because the output handler frees every
                        // frame it raises.
                        _OutputQueue.Enqueue(frame.Keep());
                    }
                }
            }
            else
            {
                // When inactive the frame is raised on the caller's thread with no Keep and no
                // Free, so the caller keeps ownership.
                _RaiseFrame(frame);
            }
        }

        private void MaybeDiscardOldData(int newFrameFootprint, long newFrameSystemTimestamp)
        {
            if (MaxData > 0)
            {
                int discardedFrameCount = 0;
                // Example: with MaxData 1000, 900 bytes queued and a 200-byte frame arriving, 1100
                // exceeds the limit and the head is discarded; if that head was 300 bytes, 800
                // fits and the loop stops. It also stops when nothing can be discarded.
                while (DataAfterAddingFootprint(newFrameFootprint) > MaxData)
                {
                    if (TryDiscardInputFrame())
                    {
                        discardedFrameCount++;
                    }
                    else
                    {
                        break;
                    }
                }
                if (discardedFrameCount > 0 && _log.IsVerboseEnabled)
                {
                    _log.Verbose(string.Format("Discarding {0} old frame(s). New frame would exceed data limit ({1} bytes).", discardedFrameCount.ToString(), MaxData.ToString()));
                }
            }

            if (MaxDelay > 0)
            {
                int discardedFrameCount = 0;
                // The comparison is >=, so a delay exactly equal to MaxDelay already discards:
                // with the head at 0 ms and the new frame at 5000 ms, the head goes and the next
                // head is checked.
                while (DelayAfterAddingSystemTimestamp(newFrameSystemTimestamp) >= MaxDelay)
                {
                    if (TryDiscardInputFrame())
                    {
                        discardedFrameCount++;
                    }
                    else
                    {
                        break;
                    }
                }
                if (discardedFrameCount > 0 && _log.IsVerboseEnabled)
                {
                    _log.Verbose(string.Format("Discarding {0} old frame(s). New frame would exceed delay limit ({1}ms).", discardedFrameCount.ToString(), MaxDelay.ToString()));
                }
            }
        }

        /// <summary>
        /// Destroy the object's resources.
        /// </summary>
        public void Destroy()
        {
            _Destroying = true;
            // Polls every 10 ms; any release or discard that started before _Destroying was set
            // finishes first.
            while (_MasterReleasing || _SelfReleasing || _Discarding)
            {
                ManagedThread.Sleep(10);
            }

            TFrame frame = default(TFrame);
            // Frames still in the input queue never reach the output handler, so their Keep is
            // released here.
            while (_InputQueue.TryDequeue(out frame))
            {
                _InputQueueFootprint.Subtract(frame.Footprint);
                frame.Free();
            }

            if (_OutputQueue != null)
            {
                // Blocks until frames already handed to the dispatch queue have been raised and
                // freed.
                _OutputQueue.WaitForDrain();
            }
        }
    }
}
