using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink {
    /// <summary>
    /// Represents a request for a new decoder key frame.
    /// </summary>
    [ComVisible(true)]
    public class FirControlFrame : PayloadSpecificControlFrame {

        #region Fields

        private FirEntry[] _Entries;

        #endregion

        #region Properties

        /// <summary>
        /// The Full Intra Request frame type.
        /// </summary>
        public new static int RegisteredFeedbackMessageType { get { return 4; } }

        /// <summary>
        /// The first FIR entry in the Entries collection.
        /// </summary>
        public FirEntry Entry {
            // Returns only the first entry; the setter replaces all entries with one, or with none
            // for null.
            get { return Utility.FirstOrDefault(Entries); }
            set { Entries = value == null ? null : new FirEntry[] { value }; }
        }

        /// <summary>
        /// A collection of Full Intra Request entries.
        /// </summary>
        public FirEntry[] Entries {
            // Never null; an unset or null value reads as an empty array.
            get { return _Entries ?? new FirEntry[0]; }
            set {
                if (value == null) {
                    value = new FirEntry[0];
                }
                _Entries = value;
            }
        }

        #endregion

        #region Constructors

        /// <summary>
        /// Parses a Full Intra Request from a data buffer.
        /// </summary>
        /// <param name="buffer">The buffer containing the Full Intra Request.</param>
        public FirControlFrame(DataBuffer buffer)
            : base(RegisteredFeedbackMessageType, buffer) {

            // Integer division: trailing bytes too short for a whole entry are ignored, and an
            // empty FCI gives no entries.
            var entryCount = FeedbackControlInformation.Length / FirEntry.FixedPayloadLength;
            Entries = new FirEntry[entryCount];

            // parse payload entries.
            var dataOffset = MediaControlFrame.FixedHeaderLength + FeedbackControlFrame.FixedPayloadHeaderLength;
            for (var i = 0; i < entryCount; i++) {
                Entries[i] = new FirEntry(buffer.Subset(dataOffset, FirEntry.FixedPayloadLength));
                dataOffset += FirEntry.FixedPayloadLength;
            }
        }

        /// <summary>
        /// Creates a new Full Intra Request.
        /// </summary>
        /// <param name="sequenceNumber">The sequence number for the entry.</param>
        public FirControlFrame(int sequenceNumber)
            : this(new FirEntry(sequenceNumber)) {
        }

        /// <summary>
        /// Creates a new Full Intra Request.
        /// </summary>
        /// <param name="entry">The entry.</param>
        public FirControlFrame(FirEntry entry)
            : this(entry == null ? null : new FirEntry[] { entry }) {
        }

        /// <summary>
        /// Creates a new Full Intra Request.
        /// </summary>
        /// <param name="entries">The entries to include.</param>
        public FirControlFrame(FirEntry[] entries)
            : base(RegisteredFeedbackMessageType, VALMEBEX.IceLink.DataBuffer.Allocate(MediaControlFrame.FixedHeaderLength + FeedbackControlFrame.FixedPayloadHeaderLength + (entries.Length * FirEntry.FixedPayloadLength))) {

            // entries must be non-null, since the base call reads its length. Entries are rebuilt
            // over this frame's own FCI with the caller's bytes written in, so they read from this
            // frame's buffer.
            Entries = new FirEntry[entries.Length];
            var offset = 0;
            var length = 0;
            for (var i = 0; i < entries.Length; ++i) {
                // The buffer was sized for FixedPayloadLength per entry, so each given entry must
                // have exactly that length.
                length = entries[i].DataBuffer.Length;
                Entries[i] = new FirEntry(FeedbackControlInformation.Subset(offset, length));
                Entries[i].DataBuffer.Write(entries[i].DataBuffer, 0);
                offset += length;
            }
        }

        #endregion
    }
}
