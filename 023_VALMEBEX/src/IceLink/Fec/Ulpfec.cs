/*
 * Adds ULPFEC forward error correction to an RTP stream carried in RED. Producer keeps copies of
 * each sent media packet until the group ends with enough frames or reaches 48 packets.
 * GenerateFec then XORs subsets of the group, picked by the masks from Context.GenerateMasks, into
 * FEC payloads that GetFecPacket later wraps as RED packets. Receiver splits incoming RED packets
 * into media, stored by sequence number, and FEC packets. ProcessReceivedFec hands the media on,
 * then uses any FEC packet that has exactly one protected packet absent to rebuild that packet by
 * XOR. Both sides work from the sizes in Context and keep no state in common.
 */
using System;
using System.Collections.Generic;

namespace VALMEBEX.IceLink.Fec
{
    /// <summary>
    /// Sizes of the ULPFEC format (RFC 5109) inside RED (RFC 2198).
    /// </summary>
    internal class Context
    {
        /// <summary>
        /// Receiver drops any packet longer than this, whether rebuilt or received.
        /// </summary>
        public const int IPPacketSize = 1500;
        /// <summary>
        /// The FEC XOR treats every byte after this fixed length as payload, on both sides.
        /// </summary>
        public const int RtpHeaderSize = 12;
        /// <summary>
        /// The level header holds a 2-byte protection length and then either a 16-bit mask (4 bytes
        /// in all) or a 48-bit mask (8 bytes in all).
        /// </summary>
        public const int FecHeaderSize = 10;
        public const int LevelHeaderSizeLBitClear = 4;
        public const int LevelHeaderSizeLBitSet = 8;
        /// <summary>
        /// Caps a producer group, and so keeps each offset inside the widest mask; the receiver
        /// also uses it as the length of its stored FEC list.
        /// </summary>
        public const int MaxMediaPackets = 48;
        public const int RedHeaderSize = 1;

        /// <summary>
        /// Sets the packets each FEC packet protects: every numFec-th packet for random loss,
        /// runs of neighbouring packets for bursty loss.
        /// </summary>
        public static bool[][] GenerateMasks(int numMedia, int numFec, FecMaskType maskType)
        {
            // masks[i][j] is true when FEC packet i covers media packet j, and each media packet
            // falls into exactly one row.
            var masks = new bool[numFec][];
            for (int i = 0; i < numFec; i++)
            {
                masks[i] = new bool[numMedia];
            }
            for (int j = 0; j < numMedia; j++)
            {
                // With 6 media and 2 FEC packets, Random gives rows {0,2,4} and {1,3,5}, while
                // Bursty gives j*2/6, so rows {0,1,2} and {3,4,5}. numFec must be above zero,
                // because both forms divide by it; GenerateFec checks this before calling.
                int i = maskType == FecMaskType.Bursty ? j * numFec / numMedia : j % numFec;
                masks[i][j] = true;
            }
            return masks;
        }

        public static int Offset(int sequenceNumber, int sequenceNumberBase)
        {
            // The distance is taken in 16-bit sequence space, so wraparound works: base 65534 and
            // sequence number 1 give (1 - 65534) & 0xFFFF = 3.
            return (sequenceNumber - sequenceNumberBase) & 0xFFFF;
        }
    }

    /// <summary>
    /// An RTP packet whose payload is a RED block.
    /// </summary>
    internal class RedPacket
    {
        public byte[] Data { get; private set; }

        public int Length
        {
            get { return Data.Length; }
        }

        /// <summary>
        /// Copies the RTP header, puts the RED payload type in it, and adds the RED header byte
        /// with the block payload type.
        /// </summary>
        public RedPacket(byte[] header, int headerLength, int redPayloadType, int blockPayloadType, byte[] payload, int payloadOffset, int payloadLength)
        {
            // The layout is the RTP header, one RED header byte, then the block. header must hold
            // at least two bytes.
            Data = new byte[headerLength + Context.RedHeaderSize + payloadLength];
            Buffer.BlockCopy(header, 0, Data, 0, headerLength);
            // Keeps the marker bit of byte 1 and replaces the 7-bit payload type with the RED one.
            Data[1] = (byte)((Data[1] & 0x80) | (redPayloadType & 0x7F));
            // Masking with 0x7F leaves the F bit clear, which marks this as the only block.
            Data[headerLength] = (byte)(blockPayloadType & 0x7F);
            Buffer.BlockCopy(payload, payloadOffset, Data, headerLength + Context.RedHeaderSize, payloadLength);
        }
    }

    /// <summary>
    /// Sends media as RED and, after each group of frames, XOR parity packets over the group.
    /// </summary>
    internal class Producer
    {
        private Context _Context;
        /// <summary>
        /// Copies of the current group's packets, cleared after each GenerateFec.
        /// </summary>
        private List<byte[]> _MediaPackets = new List<byte[]>();
        /// <summary>
        /// FEC payloads wait here, oldest first, until GetFecPacket takes them.
        /// </summary>
        private Queue<byte[]> _FecPayloads = new Queue<byte[]>();
        /// <summary>
        /// Holds the caller's own buffer rather than a copy; GetFecPacket takes the RTP header of
        /// every FEC packet from it.
        /// </summary>
        private byte[] _LastMediaPacket;
        /// <summary>
        /// Counts the marker bits seen in the current group.
        /// </summary>
        private int _Frames;
        private int _Rate;
        private int _MaxFrames = 1;
        private FecMaskType _MaskType;

        public Producer(Context context)
        {
            _Context = context;
        }

        public bool FecAvailable
        {
            // Callers check this before GetFecPacket, because its Dequeue throws on an empty
            // queue.
            get { return _FecPayloads.Count > 0; }
        }

        /// <summary>
        /// Rate is out of 255: 255 sends one FEC packet for every media packet.
        /// </summary>
        public void SetFecParameters(FecProtectionParameters parameters, int numFirstPartition)
        {
            _Rate = Math.Max(0, Math.Min(255, parameters.Rate));
            _MaxFrames = Math.Max(1, parameters.MaxFrames);
            _MaskType = parameters.MaskType;
        }

        public RedPacket BuildRedPacket(byte[] rtpPacket, int payloadLength, int headerLength, int redPayloadType)
        {
            // The header and the payload both come from rtpPacket, and the block keeps the media
            // packet's own payload type.
            return new RedPacket(rtpPacket, headerLength, redPayloadType, rtpPacket[1] & 0x7F, rtpPacket, headerLength, payloadLength);
        }

        /// <summary>
        /// Adds a sent media packet; the group is protected once its last frame ends (marker bit)
        /// or it holds the most packets one mask covers.
        /// </summary>
        public bool AddRtpPacketAndGenerateFec(byte[] rtpPacket, int payloadLength, int headerLength)
        {
            // Rejects a null packet, a packet shorter than an RTP header, or lengths that run past
            // the buffer; in those cases nothing is stored.
            if (rtpPacket == null || rtpPacket.Length < Context.RtpHeaderSize || headerLength + payloadLength > rtpPacket.Length)
            {
                return false;
            }
            // The clone keeps the parity for this group fixed even if the caller reuses its
            // buffer.
            _MediaPackets.Add((byte[])rtpPacket.Clone());
            _LastMediaPacket = rtpPacket;
            if ((rtpPacket[1] & 0x80) != 0)
            {
                _Frames++;
            }
            // The group closes after _MaxFrames frame ends or 48 packets, whichever comes first,
            // and then starts empty.
            if (_Frames >= _MaxFrames || _MediaPackets.Count >= Context.MaxMediaPackets)
            {
                GenerateFec();
                _MediaPackets.Clear();
                _Frames = 0;
            }
            return true;
        }

        public RedPacket GetFecPacket(int redPayloadType, int ulpFecPayloadType, int sequenceNumber, int headerLength)
        {
            var fec = _FecPayloads.Dequeue();
            // Needs at least one earlier AddRtpPacketAndGenerateFec call, so the FEC packet shares
            // that media packet's SSRC and timestamp.
            var red = new RedPacket(_LastMediaPacket, headerLength, redPayloadType, ulpFecPayloadType, fec, 0, fec.Length);
            // Clears the marker bit, then writes the given sequence number big-endian into bytes
            // 2-3.
            red.Data[1] &= 0x7F;
            red.Data[2] = (byte)(sequenceNumber >> 8);
            red.Data[3] = (byte)sequenceNumber;
            return red;
        }

        private void GenerateFec()
        {
            int numMedia = _MediaPackets.Count;
            // numMedia * _Rate / 256, rounded to nearest: 10 packets at rate 64 give (640 + 128)
            // >> 8 = 3, and rate 0 gives no FEC at all.
            int numFec = (numMedia * _Rate + 128) >> 8;
            if (numFec == 0)
            {
                return;
            }
            // With no more FEC than media packets, each mask row covers at least one packet.
            numFec = Math.Min(numFec, numMedia);
            // More than 16 packets need the 48-bit mask, so L is set and the level header grows to
            // 8 bytes.
            bool lBit = numMedia > 16;
            int levelHeaderSize = lBit ? Context.LevelHeaderSizeLBitSet : Context.LevelHeaderSizeLBitClear;
            int payloadOffset = Context.FecHeaderSize + levelHeaderSize;
            int sequenceNumberBase = (_MediaPackets[0][2] << 8) | _MediaPackets[0][3];
            var masks = Context.GenerateMasks(numMedia, numFec, _MaskType);

            for (int i = 0; i < numFec; i++)
            {
                // The longest protected payload sets the length, and shorter payloads are XORed as
                // if zero-padded.
                int protectionLength = 0;
                for (int j = 0; j < numMedia; j++)
                {
                    if (masks[i][j])
                    {
                        protectionLength = Math.Max(protectionLength, _MediaPackets[j].Length - Context.RtpHeaderSize);
                    }
                }
                var fec = new byte[payloadOffset + protectionLength];
                int lengthRecovery = 0;
                for (int j = 0; j < numMedia; j++)
                {
                    if (!masks[i][j])
                    {
                        continue;
                    }
                    var media = _MediaPackets[j];
                    // XORs byte 0, byte 1 (marker and payload type) and the timestamp in bytes
                    // 4-7. Bytes 2-3 are left at zero for the base written below.
                    fec[0] ^= media[0];
                    fec[1] ^= media[1];
                    for (int k = 4; k < 8; k++)
                    {
                        fec[k] ^= media[k];
                    }
                    // This holds the XOR of the payload lengths, where a payload is everything
                    // after the 12-byte header.
                    lengthRecovery ^= media.Length - Context.RtpHeaderSize;
                    for (int k = Context.RtpHeaderSize; k < media.Length; k++)
                    {
                        fec[payloadOffset + k - Context.RtpHeaderSize] ^= media[k];
                    }
                    int offset = Context.Offset((media[2] << 8) | media[3], sequenceNumberBase);
                    // Sets the mask bit for the offset, most significant bit first: offset 10 sets
                    // 0x20 in byte FecHeaderSize + 3.
                    fec[Context.FecHeaderSize + 2 + offset / 8] |= (byte)(0x80 >> (offset % 8));
                }
                // E is 0; L says which mask size follows.
                fec[0] = (byte)((fec[0] & 0x3F) | (lBit ? 0x40 : 0));
                // Writes the base, the length recovery and the protection length, all big-endian.
                fec[2] = (byte)(sequenceNumberBase >> 8);
                fec[3] = (byte)sequenceNumberBase;
                fec[8] = (byte)(lengthRecovery >> 8);
                fec[9] = (byte)lengthRecovery;
                fec[Context.FecHeaderSize] = (byte)(protectionLength >> 8);
                fec[Context.FecHeaderSize + 1] = (byte)protectionLength;
                _FecPayloads.Enqueue(fec);
            }
        }
    }

    /// <summary>
    /// Unwraps received RED packets, hands media packets on, and rebuilds a lost media packet
    /// from a FEC packet when it is the only one of its group missing.
    /// </summary>
    internal class Receiver
    {
        /// <summary>
        /// A received FEC payload with its mask unpacked; Protected[bit] stands for sequence number
        /// SequenceNumberBase + bit, modulo 65536.
        /// </summary>
        private class FecPacket
        {
            public int SequenceNumberBase;
            public bool[] Protected;
            public byte[] Payload;
            /// <summary>
            /// Taken from the carrier's RTP header and given to the rebuilt packet as its SSRC.
            /// </summary>
            public byte[] Ssrc;
        }

        private Action2<RawPacket, bool> _Callback;
        /// <summary>
        /// Received and rebuilt media, keyed by 16-bit sequence number, which Recover uses as its
        /// XOR sources.
        /// </summary>
        private Dictionary<int, byte[]> _MediaPackets = new Dictionary<int, byte[]>();
        /// <summary>
        /// Keeps insertion order so the oldest entry is evicted once more than 96 are held.
        /// </summary>
        private List<int> _MediaOrder = new List<int>();
        /// <summary>
        /// Holds at most 48 entries, dropping the oldest first.
        /// </summary>
        private List<FecPacket> _FecPackets = new List<FecPacket>();
        /// <summary>
        /// Media accepted since the last ProcessReceivedFec call.
        /// </summary>
        private List<byte[]> _Pending = new List<byte[]>();

        public Receiver(Action2<RawPacket, bool> callback)
        {
            _Callback = callback;
        }

        /// <summary>
        /// Whether the last RED packet carried only FEC.
        /// </summary>
        public bool LastPacketReceivedSoloFec { get; private set; }

        public bool AddReceivedRedPacket(int headerLength, int sequenceNumber, byte[] data, int length, int ulpFecPayloadType)
        {
            // Rejects the packet when no RED byte follows the header, or when the F bit says more
            // blocks follow.
            if (length <= headerLength || (data[headerLength] & 0x80) != 0)
            {
                // Only single-block RED is sent by the producer.
                return false;
            }
            int blockPayloadType = data[headerLength] & 0x7F;
            int blockOffset = headerLength + Context.RedHeaderSize;
            int blockLength = length - blockOffset;

            if (blockPayloadType == ulpFecPayloadType)
            {
                // This is set even when the size checks below reject the packet.
                LastPacketReceivedSoloFec = true;
                // Needs the FEC header plus the short level header before the mask can be read; a
                // second check follows once L is known.
                if (blockLength < Context.FecHeaderSize + Context.LevelHeaderSizeLBitClear)
                {
                    return false;
                }
                var payload = new byte[blockLength];
                Buffer.BlockCopy(data, blockOffset, payload, 0, blockLength);
                var fec = new FecPacket
                {
                    SequenceNumberBase = (payload[2] << 8) | payload[3],
                    Payload = payload,
                    Ssrc = new byte[] { data[8], data[9], data[10], data[11] }
                };
                // The L bit selects either 48 or 16 mask bits.
                bool lBit = (payload[0] & 0x40) != 0;
                int maskBits = lBit ? 48 : 16;
                if (blockLength < Context.FecHeaderSize + (lBit ? Context.LevelHeaderSizeLBitSet : Context.LevelHeaderSizeLBitClear))
                {
                    return false;
                }
                fec.Protected = new bool[maskBits];
                for (int bit = 0; bit < maskBits; bit++)
                {
                    // Reads the bits most significant first, in the same order the producer writes
                    // them.
                    fec.Protected[bit] = (payload[Context.FecHeaderSize + 2 + bit / 8] & (0x80 >> (bit % 8))) != 0;
                }
                _FecPackets.Add(fec);
                if (_FecPackets.Count > Context.MaxMediaPackets)
                {
                    _FecPackets.RemoveAt(0);
                }
                return true;
            }

            LastPacketReceivedSoloFec = false;
            var packet = new byte[headerLength + blockLength];
            Buffer.BlockCopy(data, 0, packet, 0, headerLength);
            // Puts the block's payload type back into byte 1 and keeps the marker bit.
            packet[1] = (byte)((packet[1] & 0x80) | blockPayloadType);
            Buffer.BlockCopy(data, blockOffset, packet, headerLength, blockLength);
            // A duplicate sequence number is neither stored nor queued, yet the method still
            // returns true.
            if (AddMedia(sequenceNumber & 0xFFFF, packet))
            {
                _Pending.Add(packet);
            }
            return true;
        }

        /// <summary>
        /// Hands on the media received since the last call, then every packet the stored FEC
        /// packets can rebuild.
        /// </summary>
        public bool ProcessReceivedFec()
        {
            // Pending media is delivered first, flagged as not recovered.
            foreach (var packet in _Pending)
            {
                Deliver(packet, false);
            }
            _Pending.Clear();

            // Passes repeat while any packet is rebuilt. For example, if FEC A covers 5 and 6, FEC
            // B covers 6 and 7, and both 6 and 7 are lost, one pass rebuilds 6 from A; only then
            // is B missing just 7 and able to rebuild it.
            bool recovered = true;
            while (recovered)
            {
                recovered = false;
                // Iterates over a snapshot because the loop removes entries from the list.
                foreach (var fec in _FecPackets.ToArray())
                {
                    int missing = -1;
                    int missingCount = 0;
                    for (int bit = 0; bit < fec.Protected.Length; bit++)
                    {
                        if (fec.Protected[bit] && !_MediaPackets.ContainsKey((fec.SequenceNumberBase + bit) & 0xFFFF))
                        {
                            missing = (fec.SequenceNumberBase + bit) & 0xFFFF;
                            missingCount++;
                        }
                    }
                    // When every protected packet is present, the FEC packet can add nothing and
                    // is dropped.
                    if (missingCount == 0)
                    {
                        _FecPackets.Remove(fec);
                    }
                    else if (missingCount == 1)
                    {
                        var packet = Recover(fec, missing);
                        // The FEC packet is dropped even when rebuilding fails; packets with two
                        // or more missing stay for later calls.
                        _FecPackets.Remove(fec);
                        if (packet != null && AddMedia(missing, packet))
                        {
                            Deliver(packet, true);
                            recovered = true;
                        }
                    }
                }
            }
            return true;
        }

        private byte[] Recover(FecPacket fec, int missing)
        {
            var payload = fec.Payload;
            bool lBit = (payload[0] & 0x40) != 0;
            int payloadOffset = Context.FecHeaderSize + (lBit ? Context.LevelHeaderSizeLBitSet : Context.LevelHeaderSizeLBitClear);
            // Works on copies, so the stored payload stays unchanged.
            var header = new byte[Context.FecHeaderSize];
            Buffer.BlockCopy(payload, 0, header, 0, Context.FecHeaderSize);
            var body = new byte[Math.Max(0, payload.Length - payloadOffset)];
            Buffer.BlockCopy(payload, payloadOffset, body, 0, body.Length);
            int lengthRecovery = (header[8] << 8) | header[9];

            // XORs every other protected packet, so what remains equals the missing packet's
            // fields. For lengths, if 100 and 80 were protected and 100 is present, 100 ^ (100 ^
            // 80) = 80.
            for (int bit = 0; bit < fec.Protected.Length; bit++)
            {
                int sequenceNumber = (fec.SequenceNumberBase + bit) & 0xFFFF;
                if (!fec.Protected[bit] || sequenceNumber == missing)
                {
                    continue;
                }
                var media = _MediaPackets[sequenceNumber];
                header[0] ^= media[0];
                header[1] ^= media[1];
                for (int k = 4; k < 8; k++)
                {
                    header[k] ^= media[k];
                }
                lengthRecovery ^= media.Length - Context.RtpHeaderSize;
                // Stops at the end of the protected bytes, even when a stored media packet is
                // longer.
                for (int k = Context.RtpHeaderSize; k < media.Length && k - Context.RtpHeaderSize < body.Length; k++)
                {
                    body[k - Context.RtpHeaderSize] ^= media[k];
                }
            }

            // Returns null when the rebuilt length exceeds the protected bytes or the packet would
            // exceed the IP size.
            if (lengthRecovery > body.Length || Context.RtpHeaderSize + lengthRecovery > Context.IPPacketSize)
            {
                return null;
            }
            var packet = new byte[Context.RtpHeaderSize + lengthRecovery];
            // Forces the version to 2 and keeps the padding, extension and CSRC count bits.
            packet[0] = (byte)((header[0] & 0x3F) | 0x80);
            packet[1] = header[1];
            packet[2] = (byte)(missing >> 8);
            packet[3] = (byte)missing;
            Buffer.BlockCopy(header, 4, packet, 4, 4);
            Buffer.BlockCopy(fec.Ssrc, 0, packet, 8, 4);
            Buffer.BlockCopy(body, 0, packet, Context.RtpHeaderSize, lengthRecovery);
            return packet;
        }

        private bool AddMedia(int sequenceNumber, byte[] packet)
        {
            if (_MediaPackets.ContainsKey(sequenceNumber))
            {
                return false;
            }
            _MediaPackets[sequenceNumber] = packet;
            _MediaOrder.Add(sequenceNumber);
            // Past 96 entries, evicts the oldest sequence number.
            if (_MediaOrder.Count > Context.MaxMediaPackets * 2)
            {
                _MediaPackets.Remove(_MediaOrder[0]);
                _MediaOrder.RemoveAt(0);
            }
            return true;
        }

        private void Deliver(byte[] packet, bool recovered)
        {
            // Drops packets longer than IPPacketSize without calling back.
            if (packet.Length > Context.IPPacketSize)
            {
                return;
            }
            var raw = new RawPacket();
            Buffer.BlockCopy(packet, 0, raw.Data, 0, packet.Length);
            raw.Length = packet.Length;
            // The field is read once, so the null check and the call use the same reference.
            var callback = _Callback;
            if (callback != null)
            {
                callback(raw, recovered);
            }
        }
    }
}
