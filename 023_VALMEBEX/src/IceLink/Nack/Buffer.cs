/*
 * A fixed-size ring of received frames, slotted by sequence number modulo its length, that hands
 * frames out in order and asks for retransmission of missing ones. Write stores a frame in its
 * slot, keeps its data buffer and raises the highest sequence number seen. Read, given the next
 * sequence number wanted, either passes the stored frame to the frame callback and frees its
 * buffer, or builds a GenericNack for that number with a bitmask of up to 16 later gaps. Two
 * shared records throttle NACKs: the first NACK time per sequence number, checked against
 * RetransmissionTimeout, and the timestamps already used to NACK.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace VALMEBEX.IceLink.Nack
{
    internal class Buffer<TFrame, TBuffer, TBufferCollection, TFormat> 
        where TFrame : MediaFrame<TBuffer, TBufferCollection, TFormat, TFrame>
        where TBuffer : MediaBuffer<TFormat, TBuffer>
        where TBufferCollection : MediaBufferCollection<TBuffer, TBufferCollection, TFormat>
        where TFormat : MediaFormat<TFormat>
    {
        /// <summary>
        /// A slot may still hold a frame from an earlier lap of the ring, so GetFrame compares
        /// sequence numbers before returning it.
        /// </summary>
        private TFrame[] _FrameBuffer;
        private List<long> _RecentTimestampsUsedToNack;
        /// <summary>
        /// Maps a missing sequence number to the system ticks of its first NACK; the value is not
        /// refreshed by later NACKs, and the entry is removed when that frame is read.
        /// </summary>
        private Dictionary<long, long> _RecentNackedPacketIndexes;
        /// <summary>
        /// Starts at zero, so Read returns false for every positive sequence number until a frame
        /// has been written.
        /// </summary>
        private long _HighestPacketIndex;

        /// <summary>
        /// Gets the name.
        /// </summary>
        /// <value>
        /// The name.
        /// </value>
        public string Name { get; private set; }

        /// <summary>
        /// Gets the length.
        /// </summary>
        /// <value>
        /// The length.
        /// </value>
        public int Length { get; private set; }

        /// <summary>
        /// Gets or sets the retransmission timeout.
        /// </summary>
        /// <value>
        /// The retransmission timeout.
        /// </value>
        public int RetransmissionTimeout { get; set; }

        public Buffer(string name, int size, Function1<int, TFrame[]> createArrayCallback)
        {
            // Milliseconds: Read divides tick differences by Constants.TicksPerMillisecond before
            // comparing against this.
            RetransmissionTimeout = 50;

            this.Name = name;
            this.Length = size;
            // Slot index is sequence number mod size; e.g. with size 512, sequence 1000 goes to
            // slot 488.
            this._FrameBuffer = createArrayCallback(size);
            this._RecentTimestampsUsedToNack = new List<long>();
            this._RecentNackedPacketIndexes = new Dictionary<long, long>();
        }

        public int Write(TFrame frame)
        {
            // Later code uses only frame.Buffer.DataBuffer, so packetized frames with exactly one
            // data buffer are required.
            if (!frame.Buffer.Format.IsPacketized)
            {
                throw new Exception("The first buffer of a frame stored to be stored in a Nack.Buffer must have a packetized format.");
            }

            if (frame.Buffer.DataBuffers.Length != 1)
            {
                throw new Exception("Nack.Buffer only supports a Frame.Buffer.DataBuffers.Length of one.");
            }

            var index = (int)(frame.Buffer.SequenceNumber % _FrameBuffer.Length);
            var existingFrame = _FrameBuffer[index];
            // Returns -2 when the slot holds a newer timestamp (incoming frame is dropped), -1 for
            // the same timestamp, and 0 once stored; a slot with an older timestamp is
            // overwritten.
            if (existingFrame != null && existingFrame.Timestamp > frame.Timestamp)
            {
                return -2;
            }
            if (existingFrame != null && existingFrame.Timestamp == frame.Timestamp)
            {
                return -1;
            }
            // Read calls Free on this buffer after the frame callback.
            frame.Buffer.DataBuffer.Keep();
            _FrameBuffer[index] = frame;
            _HighestPacketIndex = MathAssistant.Max(_HighestPacketIndex, frame.Buffer.SequenceNumber);
            return 0;
        }

        public bool Read(long sequenceNumber, int rtpSequenceNumber, long lastWrittenTimestamp, long systemTimestamp, Action1<TFrame> frameCallback, Action1<GenericNack> nackCallback)
        {
            // Numbers above the highest written cannot be known missing yet, so nothing is
            // delivered or NACKed.
            if (sequenceNumber > _HighestPacketIndex)
            {
                return false;
            }
            var trackedSequenceNumber = sequenceNumber;
            var frame = GetFrame(sequenceNumber);
            if (frame != null)
            {
                // Delivery clears both throttle records for this frame.
                _RecentTimestampsUsedToNack.Remove(frame.Timestamp);
                _RecentNackedPacketIndexes.Remove(trackedSequenceNumber);
                var buffer = frame.Buffer;
                frameCallback(frame);
                buffer.DataBuffer.Free();
                return true;
            }

            // We have a frame missing. Were we recently trying to NACK it?
            if (_RecentNackedPacketIndexes.ContainsKey(trackedSequenceNumber))
            {
                var lastSentNackTicks = _RecentNackedPacketIndexes[trackedSequenceNumber];
                // Example: first NACK at tick T, now T plus 30 ms, timeout 50, so no NACK; after
                // 50 ms, or if the stored value is zero or less, the check passes.
                if (lastSentNackTicks > 0 && (systemTimestamp - lastSentNackTicks) / Constants.TicksPerMillisecond < RetransmissionTimeout)
                {
                    return false;
                }
            }

            // Have any NACKs been sent of this timestamp (i.e. this is from a group of NACKs?)
            if (lastWrittenTimestamp != -1)
            {
                if (_RecentTimestampsUsedToNack.Contains(lastWrittenTimestamp))
                {
                    return false;
                }
                else
                {
                    _RecentTimestampsUsedToNack.Add(lastWrittenTimestamp);
                }
            }

            // Offset i is checked only while numLaterFrames exceeds i; e.g. sequence 100, highest
            // 103 checks offsets 1 and 2 and flags each empty slot.
            var numLaterFrames = _HighestPacketIndex - sequenceNumber;
            var bitmask = new GenericNack();
            // The NACK carries the RTP sequence number, while ring lookups use the sequenceNumber
            // argument.
            bitmask.PacketId = rtpSequenceNumber;
            for (var i = 1; i <= 16; i++)
            {
                if (numLaterFrames > i)
                {
                    bitmask.SetLostPacketIdPlus(i, GetFrame(sequenceNumber + i) == null ? true : false);
                }
            }

            if (!_RecentNackedPacketIndexes.ContainsKey(trackedSequenceNumber))
            {
                _RecentNackedPacketIndexes.Add(trackedSequenceNumber, systemTimestamp);
            }

            if (nackCallback != null)
            {
                nackCallback(bitmask);
            }
            // False whenever no frame was delivered; throttle state is updated even when
            // nackCallback is null.
            return false;
        }

        /// <summary>
        /// Null when the slot is empty or holds a different sequence number; Read treats both as
        /// missing.
        /// </summary>
        private TFrame GetFrame(long packetIndex)
        {
            var index = (int)(packetIndex % _FrameBuffer.Length);
            var frame = _FrameBuffer[index];
            if (frame != null && frame.Buffer.SequenceNumber == packetIndex)
            {
                return frame;
            }
            return null;
        }
    }
}
