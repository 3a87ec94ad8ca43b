/*
 * Two views of an RTP header. RtpPacket wraps one DataBuffer that holds header, payload and
 * padding. It reads each field lazily from its bit position, caches it in a field, and writes
 * changes straight back into the buffer. It resizes the buffer in place when the
 * contributing-source list or the header extension changes size, and it recomputes the offsets of
 * later parts from earlier ones: CSRCs at 12, the extension after them, the payload after the
 * header. Wrap is the entry point for received bytes and returns null for buffers too short or
 * malformed for those offsets. RtpPacketHeader is a detached copy of the same fields, filled by
 * ReadFrom and serialized by WriteTo, with the extension held as an IRtpHeaderExtension object
 * instead of raw bytes.
 */
using System;
namespace VALMEBEX.IceLink {
    [System.Obsolete]
    [System.Runtime.InteropServices.ComVisible(true)]
    public class RtpPacket {
        /// <summary>
        /// Each bool cache pairs with a Valid flag because a bool has no spare value to mean "not
        /// read yet"; the int and long caches below use -1 for that instead.
        /// </summary>
        private bool _Padding;
        private bool _PaddingValid;
        private bool _Extension;
        private bool _ExtensionValid;
        private bool _Marker;
        private bool _MarkerValid;
        /// <summary>
        /// Stays null until first read, so the getter knows to parse the list from the buffer.
        /// </summary>
        private long[] _ContributingSources;
        /// <summary>
        /// Cached extension block including its 4-byte id/length prefix; null when the X bit is
        /// clear.
        /// </summary>
        private DataBuffer _HeaderExtension;
        /// <summary>
        /// Header and Payload subset caches, rebuilt by their getters whenever their length no
        /// longer matches the computed one.
        /// </summary>
        private DataBuffer _Header;
        private DataBuffer _Payload;

        /// <summary>
        /// Returns the 24-bit abs-send-time value, or -1 when the packet has no extension or the
        /// parsed extension has no abs-send-time element; the registry tells the parser which
        /// element id carries that type.
        /// </summary>
        internal int ObtainAbsSendTime24(VALMEBEX.IceLink.Rtp.HeaderExtensionRegistry registry) {
            if (HeaderExtension != null) {
                VALMEBEX.IceLink.Rtp.HeaderAbsSendTime hast = VALMEBEX.IceLink.Rtp.HeaderExtension.ParseBytes(HeaderExtension, registry).AbsSendTime;
                return (hast != null) ? hast.AbsSendTime24 : -1;
            }
            else {
                return -1;
            }
        }

        /// <summary>
        /// Uses the id the registry assigns to abs-send-time. With an existing extension the other
        /// elements are kept by parsing, replacing this one and reserializing; without one, a new
        /// one-byte-form extension holding only this element is built. Assigning HeaderExtension at
        /// the end resizes the buffer and sets the X bit.
        /// </summary>
        internal void SetAbsSendTime(VALMEBEX.IceLink.Rtp.HeaderExtensionRegistry registry, long ntpTimestamp) {
            int id = registry.RegisteredIdForRtpHeaderExtensionType(VALMEBEX.IceLink.Rtp.HeaderExtensionType.AbsSendTime);
            VALMEBEX.IceLink.Rtp.HeaderAbsSendTime headerAbsSendTime = new VALMEBEX.IceLink.Rtp.HeaderAbsSendTime(ntpTimestamp) { Id = id };
            VALMEBEX.IceLink.Rtp.HeaderExtension headerExtension = null;
            if (HeaderExtension != null) {
                headerExtension = VALMEBEX.IceLink.Rtp.HeaderExtension.ParseBytes(HeaderExtension, registry);
                headerExtension.AbsSendTime = headerAbsSendTime;
            }
            else {
                headerExtension = new VALMEBEX.IceLink.Rtp.HeaderExtension(VALMEBEX.IceLink.Rtp.HeaderExtensionForm.OneByte, new VALMEBEX.IceLink.Rtp.HeaderExtensionElement[] {
                    headerAbsSendTime
                });
            }
            HeaderExtension = headerExtension.GetData();
        }

        /// <summary>
        /// Clears the packet's extension only when abs-send-time was its last element; otherwise
        /// the edited extension is written back.
        /// </summary>
        internal void RemoveAbsSendTime(VALMEBEX.IceLink.Rtp.HeaderExtensionRegistry registry) {
            if (HeaderExtension != null) {
                VALMEBEX.IceLink.Rtp.HeaderExtension headerExtension = VALMEBEX.IceLink.Rtp.HeaderExtension.ParseBytes(HeaderExtension, registry);
                headerExtension.AbsSendTime = null;
                if (headerExtension.ExtensionElementCount == 0) {
                    HeaderExtension = null;
                }
                else {
                    HeaderExtension = headerExtension.GetData();
                }
            }
        }

        /// <summary>
        /// Version, flags, CSRC count, marker, payload type, 2-byte sequence number, 4-byte
        /// timestamp and 4-byte SSRC fill these first 12 bytes.
        /// </summary>
        public static int FixedHeaderLength { get { return 12; } }
        public DataBuffer Buffer { get; private set; }

        private int _Version = -1;
        public int Version {
            get {
                // Read2(0, 0) takes two bits starting at bit 0 of byte 0; the other small fields
                // use the same (byte, bit) addressing, following the RTP fixed header layout.
                if (_Version == -1) { _Version = Buffer.Read2(0, 0); }
                return _Version;
            }
            set {
                if (_Version != value) {
                    Buffer.Write2(value, 0, 0);
                    _Version = value;
                }
            }
        }

        public bool Padding {
            get {
                if (!_PaddingValid) {
                    _Padding = Buffer.Read1(0, 2);
                    _PaddingValid = true;
                }
                return _Padding;
            }
            set {
                if (!_PaddingValid || _Padding != value) {
                    Buffer.Write1(value, 0, 2);
                    _Padding = value;
                    _PaddingValid = true;
                }
            }
        }

        private int _PaddingLength = -1;
        public int PaddingLength {
            get {
                if (_PaddingLength == -1) {
                    // The last byte of a padded RTP packet counts the padding bytes, itself
                    // included, so a trailing byte of 4 removes 4 bytes from the payload.
                    _PaddingLength = Padding ? Buffer.Read8(Buffer.Length - 1) : 0;
                }
                return _PaddingLength;
            }
            private set {
                if (_PaddingLength != value) {
                    // Setting Padding first keeps the P bit consistent with the length; a length
                    // of 0 clears it.
                    Padding = value > 0;
                    for (int i = 0; i < value; ++i) {
                        // Zeros fill the tail and the count goes in the final byte; for value 3
                        // the last three bytes become 0, 0, 3. The buffer is not grown, so these
                        // overwrite its current end.
                        Buffer.Write8(i < value - 1 ? 0 : value, Buffer.Length - value + i);
                    }
                }
            }
        }

        public bool Extension {
            get {
                if (!_ExtensionValid) {
                    _Extension = Buffer.Read1(0, 3);
                    _ExtensionValid = true;
                }
                return _Extension;
            }
            private set {
                if (!_ExtensionValid || _Extension != value) {
                    Buffer.Write1(value, 0, 3);
                    _Extension = value;
                    _ExtensionValid = true;
                }
            }
        }

        private int _ContributingSourceCount = -1;
        public int ContributingSourceCount {
            get {
                if (_ContributingSourceCount == -1) {
                    // Low four bits of byte 0, so the count ranges from 0 to 15.
                    _ContributingSourceCount = Buffer.Read4(0, 4);
                }
                return _ContributingSourceCount;
            }
            private set {
                if (_ContributingSourceCount != value) {
                    Buffer.Write4(value, 0, 4);
                    _ContributingSourceCount = value;
                }
            }
        }

        public bool Marker {
            get {
                if (!_MarkerValid) {
                    _Marker = Buffer.Read1(1, 0);
                    _MarkerValid = true;
                }
                return _Marker;
            }
            set {
                if (!_MarkerValid || _Marker != value) {
                    Buffer.Write1(value, 1, 0);
                    _Marker = value;
                    _MarkerValid = true;
                }
            }
        }

        private int _PayloadType = -1;
        public int PayloadType {
            get {
                if (_PayloadType == -1) {
                    // Seven bits after the marker bit in byte 1, giving 0 to 127.
                    _PayloadType = Buffer.Read7(1, 1);
                }
                return _PayloadType;
            }
            set {
                if (_PayloadType != value) {
                    Buffer.Write7(value, 1, 1);
                    _PayloadType = value;
                }
            }
        }

        private int _SequenceNumber = -1;
        public int SequenceNumber {
            get {
                if (_SequenceNumber == -1) {
                    _SequenceNumber = Buffer.Read16(2);
                }
                return _SequenceNumber;
            }
            set {
                if (_SequenceNumber != value) {
                    Buffer.Write16(value, 2);
                    _SequenceNumber = value;
                }
            }
        }

        private long _Timestamp = -1;
        public long Timestamp {
            get {
                if (_Timestamp == -1) {
                    // Timestamp and SSRC are 32-bit fields kept in long, which leaves room for the
                    // full unsigned range.
                    _Timestamp = Buffer.Read32(4);
                }
                return _Timestamp;
            }
            set {
                if (_Timestamp != value) {
                    Buffer.Write32(value, 4);
                    _Timestamp = value;
                }
            }
        }

        private long _SynchronizationSource = -1;
        public long SynchronizationSource {
            get {
                if (_SynchronizationSource == -1) {
                    _SynchronizationSource = Buffer.Read32(8);
                }
                return _SynchronizationSource;
            }
            set {
                if (_SynchronizationSource != value) {
                    Buffer.Write32(value, 8);
                    _SynchronizationSource = value;
                }
            }
        }

        public int ContributingSourcesOffset {
            get {
                // CSRC entries start directly after the 12-byte fixed header.
                return FixedHeaderLength;
            }
        }

        public int ContributingSourcesLength {
            get {
                return ContributingSourceCount * 4;
            }
        }

        public long[] ContributingSources {
            get {
                // Parsed once and cached; each entry is 4 bytes, so with a count of 3 the reads
                // are at 12, 16 and 20.
                if (_ContributingSources == null) {
                    int index = ContributingSourcesOffset;
                    long[] ssrcs = new long[ContributingSourceCount];
                    for (int i = 0; i < ContributingSourceCount; ++i) {
                        long ssrc = 0;
                        if (Buffer.TryRead32(index, out ssrc)) {
                            index += 4;
                            ssrcs[i] = ssrc;
                        }
                        else {
                            Log.Error("Could not read contributing source from buffer.");
                            // Returns null without caching anything, so a later call tries the
                            // parse again.
                            return null;
                        }
                    }
                    _ContributingSources = ssrcs;
                }
                return _ContributingSources;
            }
            set {
                // Null becomes an empty list, which removes all CSRC bytes and sets the count to
                // 0.
                if (value == null) { value = new long[0]; }
                // Reference comparison: assigning the same array instance again does nothing, even
                // if its contents changed.
                if (_ContributingSources != value) {
                    // Resizing first updates the count and makes room, so the writes below land
                    // inside the new list.
                    ResizeForContributingSources(value.Length);
                    int index = ContributingSourcesOffset;
                    for (int i = 0; i < value.Length; ++i) {
                        Buffer.Write32(value[i], index);
                        index += 4;
                    }
                    _ContributingSources = value;
                }
            }
        }

        public int HeaderExtensionOffset {
            get {
                // The extension starts after the CSRCs; with 2 CSRCs it begins at 12 + 8 = 20.
                return ContributingSourcesOffset + ContributingSourcesLength;
            }
        }

        private int _HeaderExtensionId = -1;
        public int HeaderExtensionId {
            get {
                if (_HeaderExtensionId == -1) {
                    // With the X bit clear this is 0 and the buffer is not read.
                    _HeaderExtensionId = Extension ? Buffer.Read16(HeaderExtensionOffset) : 0;
                }
                return _HeaderExtensionId;
            }
            set {
                if (_HeaderExtensionId != value) {
                    // Ensures an extension block exists at its current length, adding the 4-byte
                    // prefix if there was none, before the id goes into its first two bytes.
                    ResizeForHeaderExtension(true, HeaderExtensionLength, HeaderExtensionOffset);
                    Buffer.Write16(value, HeaderExtensionOffset);
                    _HeaderExtensionId = value;
                }
            }
        }

        private int _HeaderExtensionLength = -1;
        public int HeaderExtensionLength {
            get {
                if (_HeaderExtensionLength == -1) {
                    // The wire field counts 32-bit words, so it is multiplied by 4: a field of 2
                    // means 8 bytes of extension data, not counting the 4-byte prefix.
                    _HeaderExtensionLength = Extension ? Buffer.Read16(HeaderExtensionOffset + 2) * 4 : 0;
                }
                return _HeaderExtensionLength;
            }
            private set {
                if (_HeaderExtensionLength != value) {
                    // Stored back as words; any remainder of a byte length not divisible by 4 is
                    // dropped.
                    Buffer.Write16(value / 4, HeaderExtensionOffset + 2);
                    _HeaderExtensionLength = value;
                }
            }
        }

        public DataBuffer HeaderExtension {
            get {
                if (_HeaderExtension == null) {
                    // The subset spans the prefix plus the data, e.g. 12 bytes when the length
                    // field is 2.
                    _HeaderExtension = Extension ? Buffer.Subset(HeaderExtensionOffset, 4 + HeaderExtensionLength) : null;
                }
                return _HeaderExtension;
            }
            set {
                if (_HeaderExtension != value) {
                    if (value == null) {
                        // Null removes the whole block and clears the X bit.
                        ResizeForHeaderExtension(false, 0, HeaderExtensionOffset);
                    }
                    else {
                        // The assigned buffer carries its own 4-byte prefix, so only Length - 4 is
                        // passed as the data length, and the whole value, prefix included, is then
                        // written over the block.
                        ResizeForHeaderExtension(true, value.Length - 4, HeaderExtensionOffset);
                        Buffer.Write(value, HeaderExtensionOffset);
                    }
                    _HeaderExtension = value;
                }
            }
        }

        public int VariableHeaderLength {
            get {
                // Example: 2 CSRCs and an 8-byte extension give 8 + 4 + 8 = 20, so HeaderLength is
                // 32.
                return ContributingSourcesLength + (Extension ? 4 + HeaderExtensionLength : 0);
            }
        }

        public int HeaderLength {
            get {
                return FixedHeaderLength + VariableHeaderLength;
            }
        }

        public DataBuffer Header {
            get {
                // Rebuilt when missing or when the header size changed, as after a CSRC or
                // extension update.
                if (_Header == null || _Header.Length != HeaderLength) {
                    _Header = Buffer.Subset(0, HeaderLength);
                }
                return _Header;
            }
        }

        public int PayloadOffset {
            get {
                return HeaderLength;
            }
        }

        public int PayloadLength {
            get {
                if (Buffer == null) {
                    return 0;
                }
                // Everything between header and padding: a 100-byte buffer with a 12-byte header
                // and 4 bytes of padding has 84 payload bytes.
                return Buffer.Length - HeaderLength - PaddingLength;
            }
        }

        public DataBuffer Payload {
            get {
                if (_Payload == null || _Payload.Length != PayloadLength) {
                    _Payload = Buffer.Subset(PayloadOffset, PayloadLength);
                }
                return _Payload;
            }
            set {
                // A payload longer than the whole current buffer becomes the new buffer, as a copy
                // of value, with the current header put in front of it.
                if (value.Length > Buffer.Length) {
                    Buffer = value.Clone();
                    Buffer.Prepend(Header);
                }
                else if (Buffer.Length == HeaderLength) {
                    Buffer.Append(value);
                }
                else {
                    // Otherwise the payload overwrites the bytes after the header, and the buffer
                    // grows only when the payload would not fit.
                    if (HeaderLength + value.Length > Buffer.Length) {
                        Buffer.Resize(HeaderLength + value.Length);
                    }
                    Buffer.Write(value, HeaderLength);
                }
                _Payload = value;
            }
        }

        /// <summary>
        /// Leaves Buffer null until it is assigned through its private setter, as Wrap does.
        /// </summary>
        public RtpPacket() : base() { }
        public RtpPacket(DataBuffer payload) {
            // The 12 header bytes are left for the field setters; only Version is set here, to 2.
            this.Buffer = DataBuffer.Allocate(payload.Length + FixedHeaderLength, false);
            this.Buffer.Write(payload, FixedHeaderLength);
            this.Version = 2;
        }

        private void ResizeForContributingSources(int newContributingSourceCount) {
            // The old count is read before the resize because ContributingSourceCount is rewritten
            // afterwards.
            int oldContributingSourceCount = ContributingSourceCount;
            int newContributingSourcesLength = (newContributingSourceCount * 4);
            int oldContributingSourcesLength = (oldContributingSourceCount * 4);
            // Changes the length by 4 bytes per CSRC added or removed, with the CSRC offset passed
            // to Resize; going from 1 to 3 entries adds 8 bytes.
            Buffer.Resize(Buffer.Length + newContributingSourcesLength - oldContributingSourcesLength, ContributingSourcesOffset);
            ContributingSourceCount = newContributingSourceCount;
        }

        private void ResizeForHeaderExtension(bool newExtension, int newHeaderExtensionLength, int offset) {
            // Old state is captured first because HeaderExtensionLength depends on Extension,
            // which changes only after the resize.
            bool oldExtension = Extension;
            int oldHeaderExtensionLength = HeaderExtensionLength;
            // Sizes include the 4-byte prefix when an extension exists; going from none to 8 data
            // bytes adds 12.
            int newHeaderExtensionLengthActual = newExtension ? 4 + newHeaderExtensionLength : 0;
            int oldHeaderExtensionLengthActual = oldExtension ? 4 + oldHeaderExtensionLength : 0;
            Buffer.Resize(Buffer.Length + newHeaderExtensionLengthActual - oldHeaderExtensionLengthActual, offset);
            Extension = newExtension;
            // Without an extension there is no length field to write.
            if (newExtension) {
                HeaderExtensionLength = newHeaderExtensionLength;
            }
        }

        private void ResizeForPayload(int newPayloadLength) {
            int oldPayloadLength = PayloadLength;
            Buffer.Resize(PayloadOffset + newPayloadLength - oldPayloadLength);
        }

        /// <summary>
        /// Signed distance between 16-bit sequence numbers across wraparound: from 65534 to 2 the
        /// raw -65532 becomes 4, and from 2 to 65534 the raw 65532 becomes -4. Differences of
        /// exactly 32768 or -32768 are returned unchanged.
        /// </summary>
        public static int GetSequenceNumberDelta(int sequenceNumber, int lastSequenceNumber) {
            int sequenceDelta = sequenceNumber - lastSequenceNumber;
            if (sequenceDelta < -32768) {
                sequenceDelta += 65536;
            }
            else if (sequenceDelta > 32768) {
                sequenceDelta -= 65536;
            }
            return sequenceDelta;
        }

        public static RtpPacket Wrap(DataBuffer buffer) {
            // Checks run in order, each one guarding the reads the next one needs: fixed header,
            // version 2, payload type, room for the extension prefix after the CSRCs, then the
            // full header.
            if (buffer.Length < FixedHeaderLength) { return null; }
            RtpPacket packet = new RtpPacket { Buffer = buffer };
            if (packet.Version != 2) { return null; }
            if (packet.PayloadType >= 72 && packet.PayloadType <= 85) { return null; }
            if (packet.HeaderExtensionOffset + (packet.Extension ? 4 : 0) > buffer.Length) { return null; }
            if (packet.HeaderExtensionLength > buffer.Length) { return null; }
            // HeaderLength adds the CSRC and extension sizes, so this catches a length field
            // pointing past the end.
            if (packet.HeaderLength > buffer.Length) { return null; }
            return packet;
        }
    }
    /// <summary>
    /// Value form of an RTP header: its fields are independent properties, and no buffer is touched
    /// until ReadFrom or WriteTo runs.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class RtpPacketHeader {
        private IRtpHeaderExtension _HeaderExtension;

        public static int FixedHeaderLength { get { return 12; } }
        public int Version { get; set; }
        public bool Padding { get; set; }
        public int PaddingLength { get; private set; }
        public bool Extension { get; private set; }
        public int ContributingSourceCount { get; set; }
        public bool Marker { get; set; }
        public int PayloadType { get; set; }
        public int SequenceNumber { get; set; }
        public long Timestamp { get; set; }
        public long SynchronizationSource { get; set; }
        public long[] ContributingSources { get; set; }
        /// <summary>
        /// Assigning an extension object sets the X flag and assigning null clears it, so the two
        /// stay in step.
        /// </summary>
        public IRtpHeaderExtension HeaderExtension {
            get {
                return _HeaderExtension;
            }
            set {
                if (value == null) {
                    Extension = false;
                }
                else {
                    Extension = true;
                }
                _HeaderExtension = value;
            }
        }

        /// <summary>
        /// -1 marks the numeric fields as not set; Version starts at 2.
        /// </summary>
        public RtpPacketHeader() : base() { Version = 2; PayloadType = -1; SequenceNumber = -1; Timestamp = -1; SynchronizationSource = -1; }
        public int CalculateHeaderLength() {
            int length = FixedHeaderLength + ContributingSourceCount * 4;
            if (Extension) {
                // HeaderExtension.Length counts 32-bit words, the same value WriteTo puts in the
                // wire field; one CSRC and a 2-word extension give 12 + 4 + 8 + 4 = 28 bytes.
                length += (HeaderExtension.Length * 4) + 4;
            }
            return length;
        }

        public RtpPacketHeader Clone() {
            // Shallow copy: the CSRC array and the extension object are shared with the original.
            // Extension is assigned before HeaderExtension in the initializer, so
            // HeaderExtension's setter decides its final value.
            return new RtpPacketHeader {
                Version = Version,
                Marker = Marker,
                Padding = Padding,
                Extension = Extension,
                HeaderExtension = HeaderExtension,
                ContributingSourceCount = ContributingSourceCount,
                PayloadType = PayloadType,
                SequenceNumber = SequenceNumber,
                Timestamp = Timestamp,
                SynchronizationSource = SynchronizationSource,
                ContributingSources = ContributingSources
            };
        }

        public void WriteTo(DataBuffer buffer, int offset) {
            // Same bit positions as the RtpPacket getters, all relative to offset.
            buffer.Write2(Version, offset, 0);
            buffer.Write1(Padding, offset, 2);
            buffer.Write1(Extension, offset, 3);
            buffer.Write4(ContributingSourceCount, offset, 4);
            buffer.Write1(Marker, offset + 1, 0);
            buffer.Write7(PayloadType, offset + 1, 1);
            buffer.Write16(SequenceNumber, offset + 2);
            buffer.Write32(Timestamp, offset + 4);
            buffer.Write32(SynchronizationSource, offset + 8);
            if (ContributingSourceCount > 0) {
                // A nonzero count with a missing or differently sized array throws before any CSRC
                // is written.
                if (ContributingSources == null || ContributingSourceCount != ContributingSources.Length) {
                    throw (new Exception("Contributing sources count has a non-zero value but the contributing sources array is null or contains an invalid count."));
                }
                for (int i = 0; i < ContributingSourceCount; ++i) {
                    buffer.Write32(ContributingSources[i], offset + 12 + (i * 4));
                }
            }
            if (Extension) {
                int headerExtensionOffset = offset + FixedHeaderLength + (ContributingSourceCount * 4);
                // The two id bytes are copied raw into Data, with buffer.Index added to reach the
                // view's position in the backing array.
                buffer.Data[buffer.Index + headerExtensionOffset] = HeaderExtension.Id[0];
                buffer.Data[buffer.Index + headerExtensionOffset + 1] = HeaderExtension.Id[1];
                // Length field in 32-bit words, then the body after the 4-byte prefix.
                buffer.Write16(HeaderExtension.Length, headerExtensionOffset + 2);
                HeaderExtension.FillBuffer(buffer, headerExtensionOffset + 4);
            }
        }

        public static RtpPacketHeader ReadFrom(DataBuffer buffer) {
            // Null is returned at each point where the buffer is too short for the next part:
            // fixed header, CSRC list, extension prefix and extension body.
            if (buffer.Length < FixedHeaderLength) {
                return null;
            }
            RtpPacketHeader header = new RtpPacketHeader();
            header.Version = buffer.Read2(0, 0);
            header.Padding = buffer.Read1(0, 2);
            header.Extension = buffer.Read1(0, 3);
            header.ContributingSourceCount = buffer.Read4(0, 4);
            int length = FixedHeaderLength + (header.ContributingSourceCount * 4);
            if (buffer.Length < length) {
                return null;
            }
            header.Marker = buffer.Read1(1, 0);
            header.PayloadType = buffer.Read7(1, 1);
            header.SequenceNumber = buffer.Read16(2);
            header.Timestamp = buffer.Read32(4);
            header.SynchronizationSource = buffer.Read32(8);
            if (header.ContributingSourceCount > 0) {
                header.ContributingSources = new long[header.ContributingSourceCount];
                for (int i = 0; i < header.ContributingSourceCount; ++i) {
                    header.ContributingSources[i] = buffer.Read32(12 + (i * 4));
                }
            }
            if (header.Padding) {
                // Padding count from the last byte; when Padding is false, PaddingLength stays 0.
                header.PaddingLength = buffer.Read8(buffer.Length - 1);
            }
            if (header.Extension) {
                if (buffer.Length < length + 4) {
                    return null;
                }
                // Words to bytes, as in RtpPacket.HeaderExtensionLength.
                int headerExtensionLength = buffer.Read16(length + 2) * 4;
                if (buffer.Length < length + 4 + headerExtensionLength) {
                    return null;
                }
                // The extension keeps its two id bytes and a copied array of the body, without the
                // 4-byte prefix.
                header.HeaderExtension = new Rtp.RawHeaderExtension(new byte[] { buffer.Data[buffer.Index + length], buffer.Data[buffer.Index + length + 1] }, buffer.Subset(length + 4, headerExtensionLength).ToArray());
            }
            return header;
        }
    }
}
