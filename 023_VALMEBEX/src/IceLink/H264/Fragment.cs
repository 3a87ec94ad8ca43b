/*
 * Converts one H.264 RTP payload into a fragment whose pooled buffer holds start-code-prefixed
 * bytes for reassembly. Packet.Wrap parses the payload; an FU-A packet carries its start and end
 * flags into First and Last, and any other packet counts as a complete unit.
 */
using System;

namespace VALMEBEX.IceLink.H264
{
    [System.Runtime.InteropServices.ComVisible(true)]
    public class Fragment : VideoFragment
    {
        /// <summary>
        /// Sizes the buffer before writing, so a single pooled buffer fits the output exactly. A
        /// first piece gets a 4-byte start code plus the whole unit, including the header that
        /// Packet.Wrap rebuilt for FU-A. Later FU-A pieces drop that one-byte header, so a 500-byte
        /// unit adds only 499 bytes.
        /// </summary>
        public Fragment(RtpPacketHeader header, DataBuffer dataBuffer)
        {
            var packet = Packet.Wrap(dataBuffer);
            if (packet == null)
            {
                throw new Exception("Could not parse H.264 packet.");
            }
            if (packet.NaluType == NaluType.FuA)
            {
                First = packet.FragmentStart;
                Last = packet.FragmentEnd;
            }
            else
            {
                First = true;
                Last = true;
            }
            var encodedLength = 0;
            foreach (var nalu in packet.Nalus)
            {
                if (First)
                {
                    encodedLength += Nalu.StartCode.Length;
                    encodedLength += nalu.Buffer.Length;
                }
                else
                {
                    encodedLength += (nalu.Buffer.Length - 1);
                }
            }
            Buffer = DataBufferPool.Instance.Take(encodedLength);
            var offset = 0;
            foreach (var nalu in packet.Nalus)
            {
                if (First)
                {
                    Buffer.Write(Nalu.StartCode, offset, out offset);
                    Buffer.Write(nalu.Buffer, offset, out offset);
                }
                else
                {
                    Buffer.Write(nalu.Buffer.Subset(1), offset, out offset);
                }
            }
        }

        public override void Destroy()
        {
            Buffer.Free();
        }
    }
}
