using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// class LrrEntry.
    /// </summary>
    [ComVisible(true)]
    public class LrrEntry : ControlFrameEntry
    {
        /// <summary>
        /// Starts at -1 from the buffer constructor. Its value is not part of the 12 wire bytes.
        /// </summary>
        internal int LastSequenceNumber
        {
            get;
            set;
        }

        /// <summary>
        /// Size of one entry on the wire: a 4-byte source, 1 byte for the sequence, 1 byte for the
        /// flag and payload type, then target and current ids at bytes 8 to 11.
        /// </summary>
        public static int FixedPayloadLength
        {
            get { return 12; }
        }

        /// <summary>
        /// Gets or sets the data buffer.
        /// </summary>
        /// <value>The data buffer.</value>
        public DataBuffer DataBuffer
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or sets the synchronization source.
        /// </summary>
        /// <value>The synchronization source.</value>
        public override long SynchronizationSource
        {
            // Every field reads and writes the shared buffer directly, so changes show up in the
            // frame that owns the buffer.
            get { return DataBuffer.Read32(0); }
            set { DataBuffer.Write32(value, 0); }
        }

        /// <summary>
        /// Gets or sets the sequence number.
        /// </summary>
        /// <value>The sequence number.</value>
        public int SequenceNumber
        {
            get { return DataBuffer.Read8(4); }
            // Reduced to one byte. For example, 300 is stored as 44.
            set { DataBuffer.Write8(value % 256, 4); }
        }

        public bool CurrentIdsPresent
        {
            // The top bit of byte 5. The payload type takes the 7 bits after it.
            get { return DataBuffer.Read1(5, 0); }
            set { DataBuffer.Write1(value, 5, 0); }
        }

        public int PayloadType
        {
            get { return DataBuffer.Read7(5, 1); }
            set { DataBuffer.Write7(value, 5, 1); }
        }

        public int TargetTemporalId
        {
            get { return DataBuffer.Read3(8, 5); }
            set { DataBuffer.Write3(value, 8, 5); }
        }

        public int TargetLayerId
        {
            get { return DataBuffer.Read8(9); }
            set { DataBuffer.Write8(value, 9); }
        }

        public int CurrentTemporalId
        {
            get { return DataBuffer.Read3(10, 5); }
            set { DataBuffer.Write3(value, 10, 5); }
        }

        public int CurrentLayerId
        {
            get { return DataBuffer.Read8(11); }
            set { DataBuffer.Write8(value, 11); }
        }

        /// <summary>
        /// Initializes an instance of LrrEntry.
        /// </summary>
        /// <param name="dataBuffer">The data buffer.</param>
        public LrrEntry(DataBuffer dataBuffer)
        {
            // This is set before validation, but a failed check throws anyway.
            LastSequenceNumber = -1;

            if (dataBuffer == null)
            {
                throw new Exception("Data buffer for LRR entry cannot be null.");
            }

            // Longer buffers are accepted, but only the first 12 bytes are used.
            if (dataBuffer.Length < FixedPayloadLength)
            {
                throw new Exception("Data buffer for LRR entry must be at least " + FixedPayloadLength + " bytes.");
            }

            this.DataBuffer = dataBuffer;
        }

        /// <summary>
        /// Initializes an instance of LrrEntry.
        /// </summary>
        /// <param name="sequenceNumber">The sequence number.</param>
        public LrrEntry(int sequenceNumber)
            : this(sequenceNumber, 0, 0)
        {
        }

        /// <summary>
        /// Initializes an instance of LrrEntry.
        /// </summary>
        /// <param name="sequenceNumber">The sequence number.</param>
        /// <param name="targetTemporalId">The target temporal id.</param>
        /// <param name="targetLayerId">The target layer id.</param>
        public LrrEntry(int sequenceNumber, int targetTemporalId, int targetLayerId)
            : this(DataBuffer.Allocate(FixedPayloadLength))
        {
            SequenceNumber = sequenceNumber;
            TargetTemporalId = targetTemporalId;
            TargetLayerId = targetLayerId;
        }

        /// <summary>
        /// Initializes an instance of LrrEntry.
        /// </summary>
        /// <param name="sequenceNumber">The sequence number.</param>
        /// <param name="targetTemporalId">The target temporal id.</param>
        /// <param name="targetLayerId">The target layer id.</param>
        /// <param name="currentTemporalId">The current temporal id.</param>
        /// <param name="currentLayerId">The current layer id.</param>
        public LrrEntry(int sequenceNumber, int targetTemporalId, int targetLayerId, int currentTemporalId, int currentLayerId)
            : this(sequenceNumber, targetTemporalId, targetLayerId)
        {
            CurrentTemporalId = currentTemporalId;
            CurrentLayerId = currentLayerId;
            // The current ids are only marked as present by this constructor. The shorter ones
            // leave the flag unset.
            CurrentIdsPresent = true;
        }
    }

    /// <summary>
    /// class LrrControlFrame.
    /// </summary>
    [ComVisible(true)]
    public class LrrControlFrame : PayloadSpecificControlFrame
    {
        private LrrEntry[] _Entries;

        public static int RegisteredFeedbackMessageType
        {
            get { return 10; }
        }

        /// <summary>
        /// Gets the entry.
        /// </summary>
        /// <value>The entry.</value>
        public LrrEntry Entry
        {
            get
            {
                // Returns the first entry, or the default when there are none.
                return Utility.FirstOrDefault<LrrEntry>(Entries);
            }
            set
            {
                // Assigning null clears every entry. Any other value replaces them all with that
                // single entry.
                Entries = value == null ? null : new LrrEntry[] { value };
            }
        }

        /// <summary>
        /// Gets or sets the entries.
        /// </summary>
        /// <value>The list of entries.</value>
        public LrrEntry[] Entries
        {
            // Never returns null. An empty array stands in for an unset list.
            get { return _Entries ?? new LrrEntry[] { }; }
            set
            {
                if (value == null)
                {
                    value = new LrrEntry[] { };
                }
                _Entries = value;
            }
        }

        /// <summary>
        /// Initializes an instance of LrrControlFrame.
        /// </summary>
        /// <param name="buffer">The buffer.</param>
        public LrrControlFrame(DataBuffer buffer)
            : base(RegisteredFeedbackMessageType, buffer)
        {
            // The entry count is the control information length divided by 12. Any trailing bytes
            // beyond that are ignored.
            int entriesLength = FeedbackControlInformation.Length / LrrEntry.FixedPayloadLength;
            Entries = new LrrEntry[entriesLength];

            int offset = MediaControlFrame.FixedHeaderLength + FeedbackControlFrame.FixedPayloadHeaderLength;
            for (int i = 0; i < entriesLength; i++)
            {
                // Each entry is a view over its own 12-byte slice of the frame buffer, not a copy.
                Entries[i] = new LrrEntry(buffer.Subset(offset, LrrEntry.FixedPayloadLength));
                offset += LrrEntry.FixedPayloadLength;
            }
        }

        /// <summary>
        /// Initializes an instance of LrrControlFrame.
        /// </summary>
        /// <param name="sequenceNumber">The sequence number.</param>
        public LrrControlFrame(int sequenceNumber) : this(new LrrEntry(sequenceNumber))
        {
        }

        /// <summary>
        /// Initializes an instance of LrrControlFrame.
        /// </summary>
        /// <param name="entry">The entry.</param>
        public LrrControlFrame(LrrEntry entry)
            : this(entry == null ? null : new LrrEntry[] { entry })
        {
        }

        /// <summary>
        /// Initializes an instance of LrrControlFrame.
        /// </summary>
        /// <param name="entries">The entries.</param>
        public LrrControlFrame(LrrEntry[] entries)
            : base(RegisteredFeedbackMessageType, DataBuffer.Allocate(MediaControlFrame.FixedHeaderLength + FeedbackControlFrame.FixedPayloadHeaderLength + (LrrEntry.FixedPayloadLength * entries.Length)))
        {
            // The frame buffer is sized for entries.Length entries. Each entry is then rebuilt
            // over a slice of it.
            this.Entries = new LrrEntry[entries.Length];

            int offset = 0;
            int entryLength = 0;
            for (int i = 0; i < entries.Length; i++)
            {
                // Assumes each source buffer is 12 bytes long, matching the slots allocated in the
                // base call.
                entryLength = entries[i].DataBuffer.Length;
                this.Entries[i] = new LrrEntry(FeedbackControlInformation.Subset(offset, entryLength));
                // The source bytes are copied into the frame. Later changes to the caller's
                // entries are not reflected here.
                this.Entries[i].DataBuffer.Write(entries[i].DataBuffer, 0);
                offset += entryLength;
            }
        }
    }
}
