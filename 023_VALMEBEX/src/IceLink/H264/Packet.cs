/*
 * Moves H.264 data between start-code-delimited streams and RTP payloads in the single-unit,
 * STAP-A and FU-A forms. Packetize cuts a frame into units, groups small ones into STAP-A packets
 * and splits large ones into FU-A pieces; each packet's Buffer then builds its payload lazily
 * through GetBytes. Wrap parses one received payload into Nalus, and Depacketize joins a run of
 * packets back into one stream. NaluType, FragmentStart and FragmentEnd link the two directions.
 */
using System;
using System.Collections.Generic;

namespace VALMEBEX.IceLink.H264
{
    [System.Runtime.InteropServices.ComVisible(true)]
    public class Packet
    {
        private DataBuffer _Buffer;

        /// <summary>
        /// Packetize keeps each unit's payload within MaxPacketSize - 1 = 1149 bytes, leaving room
        /// for a header byte.
        /// </summary>
        public static int MaxPacketSize { get { return 1150; } }
        public int NaluType { get; private set; }
        public bool FragmentStart { get; private set; }
        public bool FragmentEnd { get; private set; }

        public long SequenceNumber { get; set; }
        public bool Last { get; set; }

        /// <summary>
        /// The payload is built on first read and then cached, so later changes to Nalus or to the
        /// flags are not reflected in it.
        /// </summary>
        public DataBuffer Buffer
        {
            get
            {
                if (_Buffer == null)
                {
                    _Buffer = GetBytes();
                }
                return _Buffer;
            }
        }

        public Nalu[] Nalus { get; set; }

        public static int FuSBitMask { get { return 0x80; } }
        public static int FuEBitMask { get { return 0x40; } }
        public static int FuRBitMask { get { return 0x20; } }

        /// <summary>
        /// After logging, returns null for an empty payload, for an FU-A payload shorter than 2
        /// bytes, and for a type that is none of STAP-A, FU-A or a single unit.
        /// </summary>
        public static Packet Wrap(DataBuffer buffer)
        {
            var packet = new Packet();
            var nalus = new List<Nalu>();

            if (buffer == null || buffer.Length < 1)
            {
                Log.Error("H.264 packet is empty.");
                return null;
            }

            packet.NaluType = H264.NaluType.GetNaluType(buffer.Read8(0));
            packet.FragmentStart = false;
            packet.FragmentEnd = false;

            if (packet.NaluType == H264.NaluType.StapA)
            {
                int nalSize = 0;
                // After the one-byte indicator, a STAP-A payload repeats a two-byte size followed
                // by that many unit bytes, so the size for the unit at nalStart sits at nalStart -
                // 2. For example, sizes 10 and 4 in a 19-byte payload give units at 3 and 15, and
                // nalStart then reaches 21 and stops.
                for (int nalStart = 3; nalStart < buffer.Length;)
                {
                    nalSize = buffer.Clone(false).Read16(nalStart - 2);
                    // A size that runs past the end is clamped to the bytes left, so a truncated
                    // aggregate still yields its final partial unit; a size of 0 adds nothing.
                    if (nalStart + nalSize > buffer.Length)
                    {
                        Log.Debug(String.Format("H264Packet ParseBytes packetBytes STAP-A size error: nalSize={0} packetBytesLength={1} nalStart={2} sizeBytes=[{3}]", nalSize.ToString(), buffer.Length.ToString(), nalStart.ToString(), nalSize.ToString()));
                        nalSize = buffer.Length - nalStart;
                    }
                    if (nalSize > 0)
                    {
                        nalus.Add(new Nalu(buffer.Subset(nalStart, nalSize)));
                    }
                    nalStart += nalSize + 2;
                }
            }
            else if (packet.NaluType == H264.NaluType.FuA)
            {
                if (buffer.Length < 2)
                {
                    Log.Error("H.264 FU-A packet is too short.");
                    return null;
                }

                // The FU header's S bit (0x80) marks the first piece and its E bit (0x40) the
                // last; a middle piece leaves both flags false.
                if ((buffer.Read8(1) & FuSBitMask) != 0)
                {
                    packet.FragmentStart = true;
                }
                else if ((buffer.Read8(1) & FuEBitMask) != 0)
                {
                    packet.FragmentEnd = true;
                }

                // Drops the FU indicator and overwrites the FU header with the original unit
                // header, taking F and NRI from the indicator and the type from the FU header. For
                // example, indicator 0x7C with header 0x85 gives 0x65.
                var dataBuffer = buffer.Subset(1);
                dataBuffer.Write8((buffer.Read8(0) & Nalu.FBitMask) | (buffer.Read8(0) & Nalu.NriMask) | (buffer.Read8(1) & Nalu.TypeMask), 0);
                nalus.Add(new Nalu(dataBuffer));
            }
            else if (H264.NaluType.IsSingleNalu(packet.NaluType))
            {
                nalus.Add(new Nalu(buffer));
            }
            else
            {
                Log.Error("Unsupported H.264 NALU type.");
                return null;
            }

            packet.Nalus = nalus.ToArray();
            return packet;
        }

        public Packet()
        {
            FragmentEnd = false;
            FragmentStart = false;
        }

        public Packet(Nalu nalu)
        {
            Nalus = new Nalu[] { nalu };
            NaluType = nalu.Type;
        }

        public static Packet[] Packetize(DataBuffer encodedData)
        {
            return Packetize(encodedData, 0);
        }

        /// <summary>
        /// Returns null when a unit is too large in SingleNal mode, or when nothing is produced.
        /// Every mode other than SingleNal gets STAP-A grouping together with FU-A splitting.
        /// </summary>
        public static Packet[] Packetize(DataBuffer encodedData, int packetizationMode)
        {
            var maxPayloadSize = MaxPacketSize - 1;
            var naluAccumulator = new List<Nalu>();
            var naluAccumulatorLength = 0;
            var result = new List<Packet>();

            var start = Nalu.FindNextNalu(encodedData, 0);
            var nextStart = 0;

            do
            {
                var nalu = Nalu.GetNalu(encodedData, start, out nextStart);
                if (nalu == null)
                {
                    break;
                }
                if (nalu.Payload.Length > maxPayloadSize)
                {
                    // Flush existing accumulated NAL units.
                    if (naluAccumulator.Count > 0)
                    {
                        result.Add(FlushNaluAccumulator(naluAccumulator.ToArray()));
                        naluAccumulator.Clear();
                        naluAccumulatorLength = 0;
                    }

                    if (packetizationMode == PacketizationMode.SingleNal)
                    {
                        Log.Error("NAL Unit too large for H.264 Single NAL packetization mode. NaluSize=" + nalu.Payload.Length.ToString() + ", MaxPayloadSize=" + maxPayloadSize.ToString());
                        return null;
                    }

                    // Each FU-A piece carries 1148 payload bytes plus the header byte stored
                    // below. GetBytes later expands that byte into the two-byte FU indicator and
                    // header, so a piece fills 1150 bytes. For example, a 3000-byte payload splits
                    // into pieces of 1148, 1148 and 704 bytes.
                    var length = maxPayloadSize - 1;
                    var end = false;
                    for (var i = 0; !end; i += length)
                    {
                        if (i + length >= nalu.Payload.Length)
                        {
                            length = nalu.Payload.Length - i;
                            end = true;
                        }

                        // Reserve a byte for the NAL unit header.
                        var buffer = DataBuffer.Allocate(length + 1);

                        // NAL unit header of the original NAL unit.
                        buffer.Write8((byte)(nalu.NalRefIdc | nalu.Type), 0);

                        // Fragment payload.
                        buffer.Write(nalu.Payload.Subset(i, length), 1);

                        result.Add(new Packet(new Nalu(buffer)) { NaluType = H264.NaluType.FuA, FragmentStart = (i == 0), FragmentEnd = end });
                    }
                }
                else if (nalu.Payload.Length > 0)
                {
                    // One NAL per RTP packet.
                    if (packetizationMode == PacketizationMode.SingleNal)
                    {
                        result.Add(new Packet(nalu));
                    }
                    else
                    {
                        // Accumulate NAL units in the STAP-A until they reach the MTU size.
                        if (naluAccumulatorLength + nalu.Payload.Length > maxPayloadSize && naluAccumulator.Count > 0)
                        {
                            // Reached when adding this unit would push the summed payload lengths
                            // past 1149. Only payload lengths are summed; unit headers and STAP-A
                            // size fields are not counted.
                            result.Add(FlushNaluAccumulator(naluAccumulator.ToArray()));
                            naluAccumulator.Clear();
                            naluAccumulatorLength = 0;
                        }

                        naluAccumulator.Add(nalu);
                        naluAccumulatorLength += nalu.Payload.Length;
                    }
                }
                // Moves past the returned unit (skipped units lie before it) and the following
                // start code, since nextStart holds that start code's length.
                start = nalu.Buffer.Index - encodedData.Index + nalu.Buffer.Length + nextStart;

            } while ((start) < encodedData.Length);

            // Units still grouped are flushed last. Null is returned only when no packet at all
            // was produced.
            if (naluAccumulator.Count > 0)
            {
                result.Add(FlushNaluAccumulator(naluAccumulator.ToArray()));
            }
            else if (result.Count == 0)
            {
                Log.Error("Cannot packetize data.");
                return null;
            }
            return result.ToArray();
        }

        /// <summary>
        /// A STAP-A payload is the indicator followed by each unit with its two-byte length in
        /// front. An FU-A payload is the indicator and FU header followed by the piece. Any other
        /// packet is its unit bytes unchanged. The indicator takes its NRI from the first unit.
        /// </summary>
        private DataBuffer GetBytes()
        {
            DataBuffer rtpBytes;

            // STAP-A Indicator
            if (NaluType == H264.NaluType.StapA)
            {
                rtpBytes = DataBuffer.Wrap(new byte[] { (byte)(((Nalus[0].FBit) ? 1 : 0) | Nalus[0].NalRefIdc | NaluType) });
            }
            else if (NaluType == H264.NaluType.FuA)
            {
                // FU Indicator
                rtpBytes = DataBuffer.Wrap(new byte[] { (byte)(((Nalus[0].FBit) ? 1 : 0) | Nalus[0].NalRefIdc | H264.NaluType.FuA),
                // FU Header
                (byte)((FragmentStart ? FuSBitMask : 0) | (FragmentEnd ? FuEBitMask : 0) | Nalus[0].Type)});
            }
            else
            {
                rtpBytes = DataBuffer.Empty;
            }

            for (int i = 0; i < Nalus.Length; i++)
            {
                if (NaluType == H264.NaluType.StapA)
                {
                    rtpBytes.Append(Nalus[i].ShortLength);
                }
                if (NaluType == H264.NaluType.FuA)
                {
                    rtpBytes.Append(Nalus[i].Payload);
                }
                else
                {
                    rtpBytes.Append(Nalus[i].Buffer);
                }
            }

            return rtpBytes;
        }

        /// <summary>
        /// A lone unit is sent on its own rather than wrapped in a one-entry STAP-A.
        /// </summary>
        private static Packet FlushNaluAccumulator(Nalu[] nalus)
        {
            if (nalus.Length == 1)
            {
                return new Packet(nalus[0]);
            }
            else
            {
                return new Packet() { NaluType = H264.NaluType.StapA, Nalus = nalus };
            }
        }

        public static DataBuffer Depacketize(Packet[] packets)
        {
            return Depacketize(packets, 0);
        }

        /// <summary>
        /// A starting FU-A piece adds a start code and its rebuilt header, and later pieces add
        /// only the bytes after their header, so packets must come in order. Every unit of any
        /// other packet gets its own start code.
        /// </summary>
        public static DataBuffer Depacketize(Packet[] packets, int packetizationMode)
        {
            var result = DataBuffer.Empty;

            foreach (var p in packets)
            {
                if (p.NaluType == H264.NaluType.FuA)
                {
                    if (p.FragmentStart)
                    {
                        result.Append(Nalu.StartCode);
                        result.Append(p.Nalus[0].Buffer);
                    }
                    else
                    {
                        result.Append(p.Nalus[0].Payload);
                    }
                }
                else
                {
                    foreach (var nalu in p.Nalus)
                    {
                        result.Append(Nalu.StartCode);
                        result.Append(nalu.Buffer);
                    }
                }
            }

            return result;
        }
    }
}
