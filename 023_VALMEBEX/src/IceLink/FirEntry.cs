using System;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Full Intra-frame Request entry.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class FirEntry : ControlFrameEntry
    {
        /// <summary>
        /// Gets the fixed payload length.
        /// </summary>
        public static int FixedPayloadLength { get { return 8; } }

        /// <summary>
        /// Gets/sets the data buffer.
        /// </summary>
        public DataBuffer DataBuffer { get; set; }

        /// <summary>
        /// Gets/sets the synchronization source.
        /// </summary>
        public override long SynchronizationSource
        {
            // The SSRC takes bytes 0-3 and the sequence number byte 4 of the 8-byte entry.
            get { return DataBuffer.Read32(0); }
            set { DataBuffer.Write32(value, 0); }
        }

        /// <summary>
        /// Gets/sets the sequence number.
        /// </summary>
        public int SequenceNumber
        {
            get { return DataBuffer.Read8(4); }
            // Only 8 bits are stored, so values wrap; 300 is written as 44.
            set { DataBuffer.Write8(value % 256, 4); }
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="FirEntry"/> class.
        /// </summary>
        public FirEntry(DataBuffer dataBuffer)
        {
            // A null or short buffer is refused at construction rather than failing later on
            // access.
            if (dataBuffer == null) { throw new Exception("Data buffer for FIR entry cannot be null."); }
            if (dataBuffer.Length < FixedPayloadLength) { throw new Exception("Data buffer for FIR entry must be at least " + FixedPayloadLength + " bytes."); }
            DataBuffer = dataBuffer;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="FirEntry"/> class.
        /// </summary>
        public FirEntry(int sequenceNumber)
            : this(DataBuffer.Allocate(FixedPayloadLength))
        {
            SequenceNumber = sequenceNumber;
        }

        /// <summary>
        /// Gets the sequence number delta.
        /// </summary>
        public static int GetSequenceNumberDelta(int sequenceNumber, int lastSequenceNumber)
        {
            // Wrap-aware difference of 8-bit sequence numbers, within -128 to 128. Example:
            // sequence 2 after 250 gives -248, plus 256 makes 8.
            var diff = sequenceNumber - lastSequenceNumber;
            if (diff < -128) { diff += 256; }
            else if (diff > 128) { diff -= 256; }
            return diff;
        }
    }
}
