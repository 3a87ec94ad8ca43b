using System;

namespace VALMEBEX.IceLink.Vp8
{
    /// <summary>
    /// A view over one VP8 payload descriptor plus its payload. Every property reads or writes the
    /// shared Buffer in place, and each optional field's offset depends on which earlier flags are
    /// set.
    /// </summary>
    internal class Packet
    {
        #region Properties

        //|X|R|N|S|PartIdx| (REQUIRED)
        public bool ExtendedControlBitsPresent
        {
            get
            {
                // Byte 0 holds X|R|N|S|PartIdx. Bit 1 (R) is never read.
                return Buffer.Read1(0, 0);
            }
            private set
            {
                Buffer.Write1(value, 0, 0);
            }
        }
        public bool NonReferenceFrame
        {
            get
            {
                return Buffer.Read1(0, 2);
            }
            set
            {
                Buffer.Write1(value, 0, 2);
            }
        }
        public bool StartOfPartition
        {
            get
            {
                return Buffer.Read1(0, 3);
            }
            set
            {
                Buffer.Write1(value, 0, 3);
            }
        }
        public int PartitionIndex
        {
            get
            {
                return Buffer.Read3(0, 5);
            }
            set
            {
                Buffer.Write3(value, 0, 5);
            }
        }

        //|I|L|T|K| RSV | (OPTIONAL, IF X)
        public bool PictureIdPresent
        {
            get
            {
                // The I, L, T and K flags exist only when X is set. Otherwise they read as false,
                // so nothing is read from byte 1.
                if (!ExtendedControlBitsPresent)
                    return false;
                return Buffer.Read1(1, 0);
            }
            private set
            {
                Buffer.Write1(value, 1, 0);
            }
        }
        public bool TemporalLevelZeroIndexPresent
        {
            get
            {
                if (!ExtendedControlBitsPresent)
                    return false;
                return Buffer.Read1(1, 1);
            }
            private set
            {
                Buffer.Write1(value, 1, 1);
            }
        }
        public bool TemporalLayerIndexPresent
        {
            get
            {
                if (!ExtendedControlBitsPresent)
                    return false;
                return Buffer.Read1(1, 2);
            }
            private set
            {
                Buffer.Write1(value, 1, 2);
            }
        }
        public bool KeyIndexPresent
        {
            get
            {
                if (!ExtendedControlBitsPresent)
                    return false;
                return Buffer.Read1(1, 3);
            }
            private set
            {
                Buffer.Write1(value, 1, 3);
            }
        }

        //|I|M| PictureID   | (OPTIONAL, IF I)
        public bool PictureIdExtensionPresent
        {
            get
            {
                if (!PictureIdPresent)
                    return false;
                return Buffer.Read1(2, 0);
            }
            private set
            {
                Buffer.Write1(value, 2, 0);
            }
        }
        public int PictureId
        {
            get
            {
                if (PictureIdPresent)
                {
                    if (!PictureIdExtensionPresent)
                        return Buffer.Read7(2, 1);
                    else
                        return Buffer.Read15(2, 1);
                }
                // -1 means no picture ID is present.
                return -1;
            }
            set
            {
                if (ExtendedControlBitsPresent)
                {
                    if (PictureIdPresent)
                    {
                        // Values above 127 do not fit in 7 bits, so one byte is inserted after the
                        // existing ID byte to make room for 15 bits.
                        if (!PictureIdExtensionPresent && value > 0x7F)
                        {
                            ResizeBuffer(Buffer.Length + 1, 3);
                            PictureIdExtensionPresent = true;
                        }
                    }
                    else
                    {
                        ResizeBuffer(Buffer.Length + 2, 2);
                        PictureIdPresent = true;
                        PictureIdExtensionPresent = true;
                    }
                }
                else
                {
                    ResizeBuffer(Buffer.Length + 3, 1);
                    ExtendedControlBitsPresent = true;
                    PictureIdPresent = true;
                    PictureIdExtensionPresent = true;
                }

                if (PictureIdExtensionPresent)
                    Buffer.Write15(value, 2, 1);
                else
                    Buffer.Write7(value, 2, 1);
            }
        }

        /// <summary>
        /// Inserts newLength minus the old length bytes at offset, keeping the bytes before and
        /// after it. A pooled buffer that cannot grow in place is copied into a new pooled buffer,
        /// and the old one is returned to the pool.
        /// </summary>
        private void ResizeBuffer(int newLength, int offset)
        {
            if (Buffer.IsPooled && !Buffer.CanResize(newLength, offset))
            {
                var oldBuffer = Buffer;
                var newBuffer = DataBufferPool.Instance.Take(newLength);
                newBuffer.Write(oldBuffer.Subset(0, offset));
                // The tail is written after the gap, so it keeps its order behind the inserted
                // bytes.
                newBuffer.Write(oldBuffer.Subset(offset), offset + (newLength - oldBuffer.Length));
                Buffer = newBuffer;
                oldBuffer.Free();
            }
            else
                Buffer.Resize(newLength, offset);
        }

        //|L| TL0PICIDX  | (OPTIONAL, IF L)
        public int TemporalLevelZeroIndex
        {
            get
            {
                // TL0PICIDX follows the X byte and any picture ID: offset 2, plus 1 or 2 for the
                // ID.
                int tl0PicIdOffset = 2;
                if (PictureIdPresent)
                {
                    tl0PicIdOffset++;
                    if (PictureIdExtensionPresent)
                        tl0PicIdOffset++;
                }

                if (!TemporalLevelZeroIndexPresent)
                    return -1;
                return Buffer.Read8(tl0PicIdOffset);
            }
            set
            {
                int tl0PicIdOffset = 2;
                if (PictureIdPresent)
                {
                    tl0PicIdOffset++;
                    if (PictureIdExtensionPresent)
                        tl0PicIdOffset++;
                }

                // Sets the L flag (and X when needed) and inserts a byte at this offset if absent.
                if (!ExtendedControlBitsPresent)
                {
                    ResizeBuffer(Buffer.Length + 2, 1);
                    Buffer.Write8(0, 1);
                    ExtendedControlBitsPresent = true;
                    TemporalLevelZeroIndexPresent = true;
                }
                else if (!TemporalLevelZeroIndexPresent)
                {
                    ResizeBuffer(Buffer.Length + 1, tl0PicIdOffset);
                    TemporalLevelZeroIndexPresent = true;
                }
                Buffer.Write8(value, tl0PicIdOffset);
            }
        }

        //|T|K| TID | Y | KEYIDX |  (OPTIONAL, IF T OR K)
        public int TemporalLayerIndex
        {
            get
            {
                int tid_yOffset = 2;
                if (PictureIdPresent)
                {
                    tid_yOffset++;
                    if (PictureIdExtensionPresent)
                        tid_yOffset++;
                }
                if (TemporalLevelZeroIndexPresent)
                    tid_yOffset++;

                if (!TemporalLayerIndexPresent)
                    return -1;
                // TID is the top 2 bits of the T/K byte.
                return Buffer.Read2(tid_yOffset, 0);
            }
            private set
            {
                int tid_yOffset = 2;
                if (PictureIdPresent)
                {
                    tid_yOffset++;
                    if (PictureIdExtensionPresent)
                        tid_yOffset++;
                }
                if (TemporalLevelZeroIndexPresent)
                    tid_yOffset++;

                Buffer.Write2(value, tid_yOffset, 0);
            }
        }
        public bool LayerSync
        {
            get
            {
                //w/out KEYIDX
                int tid_yOffset = 2;
                if (PictureIdPresent)
                {
                    tid_yOffset++;
                    if (PictureIdExtensionPresent)
                        tid_yOffset++;
                }
                if (TemporalLevelZeroIndexPresent)
                    tid_yOffset++;

                // The Y bit shares the TID/KEYIDX byte, which exists when either T or K is set.
                if (!TemporalLayerIndexPresent && !KeyIndexPresent)
                    return false;
                return Buffer.Read1(tid_yOffset, 2);
            }
            private set
            {
                //w/out KEYIDX
                int tid_yOffset = 2;
                if (PictureIdPresent)
                {
                    tid_yOffset++;
                    if (PictureIdExtensionPresent)
                        tid_yOffset++;
                }
                if (TemporalLevelZeroIndexPresent)
                    tid_yOffset++;

                Buffer.Write1(value, tid_yOffset, 2);
            }
        }
        public int KeyIndex
        {
            get
            {
                int keyIdxOffset = 2;
                if (PictureIdPresent)
                {
                    keyIdxOffset++;
                    if (PictureIdExtensionPresent)
                        keyIdxOffset++;
                }
                if (TemporalLevelZeroIndexPresent)
                    keyIdxOffset++;

                if (!KeyIndexPresent)
                    return -1;
                // KEYIDX is the low 5 bits of the same byte that holds TID and Y.
                return Buffer.Read5(keyIdxOffset, 3);
            }
            private set
            {
                int keyIdxOffset = 2;
                if (PictureIdPresent)
                {
                    keyIdxOffset++;
                    if (PictureIdExtensionPresent)
                        keyIdxOffset++;
                }
                if (TemporalLevelZeroIndexPresent)
                    keyIdxOffset++;

                Buffer.Write5(value, keyIdxOffset, 3);
            }
        }

        public DataBuffer Buffer
        {
            get; private set;
        }

        public static int FixedHeaderLength
        {
            get { return 1; }
        }

        public int VariableHeaderLength
        {
            get
            {
                // One byte each for X, the picture ID (two when extended), TL0PICIDX, and a single
                // shared byte for T and K.
                int length = (ExtendedControlBitsPresent ? 1 : 0) +
                    (PictureIdPresent ? 1 : 0) +
                    (PictureIdExtensionPresent ? 1 : 0) +
                    (TemporalLevelZeroIndexPresent ? 1 : 0) +
                    ((KeyIndexPresent || TemporalLayerIndexPresent) ? 1 : 0);
                return length;
            }
        }

        public int HeaderLength
        {
            get { return FixedHeaderLength + VariableHeaderLength; }
        }

        public DataBuffer Header
        {
            get
            {
                return Buffer.Subset(0, HeaderLength);
            }
        }

        public int PayloadOffset
        {
            get { return HeaderLength; }
        }

        public int PayloadLength
        {
            get
            {
                if (Buffer == null)
                    return 0;

                int length = Buffer.Length - HeaderLength;
                if (length < 0)
                    return 0;
                return length;
            }
        }

        public DataBuffer Payload
        {
            get
            {
                // Returns null rather than an empty buffer when only the header remains.
                if (PayloadLength <= 0)
                    return null;
                return Buffer.Subset(PayloadOffset);
            }
            set
            {
                // A payload longer than the current buffer replaces it. The header is copied
                // first, because reading Header after Buffer is replaced would slice the new data.
                if (value.Length > Buffer.Length)
                {
                    //read off the current header
                    var header = Header;

                    //the new buffer becomes our payload
                    Buffer = value.Clone();

                    //now we know our full header, prepend it to the new payload
                    Buffer.Prepend(header);
                }
                else
                {
                    // When only the header remains, the new payload is appended after it.
                    if (Buffer.Length == HeaderLength)
                        Buffer.Append(value);
                    else
                    {
                        if (HeaderLength + value.Length > Buffer.Length)
                            Buffer.Resize(HeaderLength + value.Length);
                        Buffer.Write(value, HeaderLength);
                        if (HeaderLength + value.Length < Buffer.Length)
                            Buffer = Buffer.Subset(0, HeaderLength + value.Length);
                    }
                }
            }
        }

        #endregion

        #region Constructors

        public Packet()
        {

        }

        /// <summary>
        /// Reserves the one mandatory descriptor byte in front of a copy of the payload. Every flag
        /// starts cleared apart from S.
        /// </summary>
        public Packet(DataBuffer payload, bool startOfPartition)
        {
            //set buffer
            Buffer = DataBuffer.Allocate(payload.Length + FixedHeaderLength);
            Buffer.Write(payload, FixedHeaderLength);

            //set payload
            Payload = Buffer.Subset(FixedHeaderLength);

            //set properties
            StartOfPartition = startOfPartition;
        }

        public Packet(DataBuffer payload, bool startOfPartition, bool nonReferenceFrame)
            : this(payload, startOfPartition)
        {
            NonReferenceFrame = nonReferenceFrame;
        }

        public Packet(DataBuffer payload, bool startOfPartition, bool nonReferenceFrame, byte partitionIndex)
            : this(payload, startOfPartition, nonReferenceFrame)
        {
            //set properties
            PartitionIndex = partitionIndex;
        }

        #endregion

        #region Packetization

        /// <summary>
        /// Walks the optional descriptor fields to find where the payload starts. It needs at least
        /// one payload byte. Truncated or malformed input is logged and returns null instead of
        /// throwing.
        /// </summary>
        public static Packet Wrap(DataBuffer packetBuffer)
        {
            try
            {
                int offset = 0;

                var packet = new Packet();
                packet.Buffer = packetBuffer;
                offset++;

                if (packet.ExtendedControlBitsPresent)
                {
                    offset++;
                    if (packet.PictureIdPresent)
                    {
                        if (packet.PictureIdExtensionPresent)
                            offset += 2;
                        else
                            offset++;
                    }
                    if (packet.TemporalLevelZeroIndexPresent)
                        offset++;
                    if (packet.TemporalLayerIndexPresent || packet.KeyIndexPresent)
                        offset++;
                }

                if (offset + 1 > packetBuffer.Length)
                {
                    Log.Error("VP8 packet payload must be at least 1 byte.");
                    return null;
                }

                packet.Payload = packetBuffer.Subset(offset);
                return packet;
            }
            catch (Exception ex)
            {
                Log.Error("Malformed VP8 packet.", ex);
            }
            return null;
        }

        #endregion
    }
}
