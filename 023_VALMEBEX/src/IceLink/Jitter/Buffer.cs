/*
 * Holds incoming media frames in a priority queue ordered by sequence number and releases them to
 * a callback after a fixed playout delay, measured against a system clock. The first Push records
 * the frame's media timestamp and the clock reading as a shared start point, and every Push
 * triggers a release pass. ProcessFrames takes due frames off the queue under a lock. Outside the
 * lock it raises only frames newer than the last one raised, then frees their data buffers. Flush
 * releases everything at once, and Destroy frees everything without raising it.
 */
using System;
using System.Collections.Generic;

namespace VALMEBEX.IceLink.Jitter
{
    internal class Buffer<TFrame, TBuffer, TBufferCollection, TFormat>
        where TFrame : MediaFrame<TBuffer, TBufferCollection, TFormat, TFrame>
        where TBuffer : MediaBuffer<TFormat, TBuffer>
        where TBufferCollection : MediaBufferCollection<TBuffer, TBufferCollection, TFormat>
        where TFormat : MediaFormat<TFormat>
    {
        private static ILog _log = Log.GetLogger(typeof(Buffer<,,,>));

        private PriorityQueue<TFrame> _FrameQueue;
        private object _FrameQueueLock;
        private long _StartSystemTimestamp;
        private long _StartTimestamp;
        /// <summary>
        /// Both fields start at -1, meaning nothing has been raised yet. Push uses the timestamp to
        /// reject late frames, and ProcessFrames uses the sequence number to skip out-of-order
        /// ones.
        /// </summary>
        private long _LastRaisedTimestamp;
        private long _LastRaisedSequenceNumber;

        public int ClockRate
        {
            get;
            private set;
        }

        public Action1<TFrame> OnFrame 
        {
            get;
            private set;
        }

        /// <summary>
        /// Playout delay in milliseconds, 100 by default. A frame is held until the wall time since
        /// the first push exceeds the frame's media offset by this amount.
        /// </summary>
        public int Length 
        { 
            get;
            set;
        }

        internal Function0<long> GetSystemTimestamp
        {
            get;
            set;
        }

        public Buffer(int clockRate, Action1<TFrame> onFrame)
        {
            if (onFrame == null)
            {
                throw new Exception("Frame callback cannot be null.");
            }

            ClockRate = clockRate;
            OnFrame = onFrame;
            Length = 100;
            GetSystemTimestamp = ManagedStopwatch.GetTimestamp;

            _FrameQueue = new PriorityQueue<TFrame>(CompareBySequenceNumber);
            _FrameQueueLock = new object();
            _StartSystemTimestamp = -1;
            _StartTimestamp = -1;
            _LastRaisedTimestamp = -1;
            _LastRaisedSequenceNumber = -1;
        }


        public bool Push(TFrame frame)
        {
            //if this frame is older than the last one raised then return failure so the caller can renegotiate
            if (_LastRaisedTimestamp != -1 && frame.Timestamp < _LastRaisedTimestamp)
            {
                return false;
            }

            // Keep is called before the frame is queued. ProcessFrames later calls Free on every
            // data buffer of the frame, whether or not the frame is raised.
            frame.Keep();
            lock (_FrameQueueLock)
            {
                // The first pushed frame anchors both clocks, and every later frame is timed
                // relative to it.
                if (_StartSystemTimestamp == -1)
                {
                    _StartSystemTimestamp = GetSystemTimestamp();
                    _StartTimestamp = frame.Timestamp;
                }
                _FrameQueue.Enqueue(frame);
            }

            // Frames become due only when Push, Flush or Destroy runs ProcessFrames, so each push
            // releases whatever is ready at that moment.
            RaiseFrames();

            return true;
        }


        private void RaiseFrames()
        {
            ProcessFrames(false, true);
        }

        public void Flush()
        {
            ProcessFrames(true, true);
        }

        public void Destroy()
        {
            ProcessFrames(true, false);
        }

        private void ProcessFrames(bool flush, bool raise)
        {
            long elapsedTicks = (GetSystemTimestamp() - _StartSystemTimestamp);
            // Subtracting Length delays the due point. Example: with ClockRate 90000 and Length
            // 100, a frame 9000 units after the first has a 100 ms offset, so it is released once
            // at least 200 ms have passed since the first push.
            long elapsedMilliseconds = (elapsedTicks / Constants.TicksPerMillisecond) - Length;

            var frames = new List<TFrame>();
            lock (_FrameQueueLock)
            {
                while (_FrameQueue.Count > 0)
                {
                    TFrame f = _FrameQueue.Peek();
                    // The loop stops at the first head that is not yet due. Frames queued behind
                    // it wait, even if their own time has passed.
                    if (!flush)
                    {
                        var framePeriodMilliseconds = ((f.Timestamp - _StartTimestamp) * Constants.MillisecondsPerSecond) / ClockRate;
                        if (framePeriodMilliseconds > elapsedMilliseconds)
                        {
                            break;
                        }
                    }
                    frames.Add(_FrameQueue.Dequeue());
                }
            }

            foreach (var frame in frames)
            {
                // Data buffers are gathered before OnFrame runs and freed right after it returns,
                // so the callback must not keep them.
                var dataBuffs = new List<DataBuffer>();
                foreach (var buffer in frame.Buffers)
                {
                    foreach (var dataBuffer in buffer.DataBuffers)
                    {
                        dataBuffs.Add(dataBuffer);
                    }
                }

                if (raise)
                {
                    long sequenceNumber = frame.SequenceNumber;
                    // A frame whose sequence number is -1 uses its last buffer's number instead,
                    // the same rule CompareBySequenceNumber applies.
                    if (sequenceNumber == -1)
                    {
                        sequenceNumber = frame.LastBuffer.SequenceNumber;
                    }

                    //we check the sequence number because we don't want to render an old frame we just received 
                    //after we've already rendered a newer one
                    if (sequenceNumber > _LastRaisedSequenceNumber)
                    {
                        _LastRaisedTimestamp = frame.Timestamp;
                        _LastRaisedSequenceNumber = sequenceNumber;
                        OnFrame(frame);
                    }
                }

                foreach (var dataBuff in dataBuffs)
                {
                    dataBuff.Free();
                }
            }
        }

        /// <summary>
        /// Returns Positive when frame1's effective sequence number is larger, Negative when it is
        /// smaller, and Equal otherwise.
        /// </summary>
        private CompareResult CompareBySequenceNumber(TFrame frame1, TFrame frame2)
        {
            long frame1SequenceNumber = frame1.SequenceNumber;
            if (frame1SequenceNumber == -1)
            {
                frame1SequenceNumber = frame1.LastBuffer.SequenceNumber;
            }

            long frame2SequenceNumber = frame2.SequenceNumber;
            if (frame2SequenceNumber == -1)
            {
                frame2SequenceNumber = frame2.LastBuffer.SequenceNumber;
            }

            var diff = frame1SequenceNumber - frame2SequenceNumber;

            if (diff > 0)
            {
                return CompareResult.Positive;
            }
            else if (diff < 0)
            {
                return CompareResult.Negative;
            }
            else
            {
                return CompareResult.Equal;
            }
        }
    }
}
