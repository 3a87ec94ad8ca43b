/*
 * Holds one H.264 frame's packets in sequence-number order, reports when they form a complete run,
 * and concatenates their NAL units with start codes. Age only grows through IncreaseAge calls and
 * is compared against a static limit shared by every frame.
 */
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace VALMEBEX.IceLink.H264
{
    [System.Runtime.InteropServices.ComVisible(true)]
    public class Frame
    {
        /// <summary>
        /// Static, so setting MaxAge changes the limit for every pending frame at once.
        /// </summary>
        private static int _MaxAge = 2;
        public static int MaxAge
        {
            get { return _MaxAge; }
            set { _MaxAge = value; }
        }

        private int Age;

        private List<Packet> Packets = new List<Packet>();

        public Frame(Packet packet)
        {
            Add(packet);
        }

        public void Add(Packet packet)
        {
            // Insertion keeps the list sorted. With 5 and 7 stored, adding 6 goes at index 1,
            // giving 5, 6, 7. Because the test is strict, a duplicate number lands after its twin.
            int index;
            for (index = 0; index < Packets.Count; index++)
            {
                Packet existingPacket = Packets[index];
                if (packet.SequenceNumber < existingPacket.SequenceNumber)
                {
                    // insert here
                    Packets.Insert(index, packet);
                    return;
                }
            }

            // insert at end
            Packets.Add(packet);
        }

        public void IncreaseAge()
        {
            Age++;
        }

        public bool IsAged
        {
            get { return Age >= MaxAge; }
        }

        public bool IsComplete
        {
            get 
            {
                // The constructor always adds a packet, so the list is never empty here.
                if (!Packets[Packets.Count - 1].Last)
                {
                    return false;
                }
                // Sequence numbers must rise by exactly one. With 10, 11 and 13, expected is 12 at
                // the third packet, so the frame is incomplete; a duplicate 10, 10 also fails.
                long expected = -1;
                foreach (var packet in Packets)
                {
                    if (expected == -1)
                    {
                        expected = packet.SequenceNumber;
                    }
                    else
                    {
                        expected++;
                        if (expected != packet.SequenceNumber)
                        {
                            return false;
                        }
                    }
                }
                return true;
            }
        }

        public DataBuffer Assemble(out long sequenceNumber)
        {
            DataBuffer payloadBuffer = DataBuffer.Empty;
            sequenceNumber = 0;
            foreach (var packet in Packets)
            {
                // The out value ends as the highest sequence number in the frame.
                sequenceNumber = MathAssistant.Max(packet.SequenceNumber, sequenceNumber);
                foreach (var payload in packet.Nalus)
                {
                    // Whole NAL units and the first piece of a fragmented one (types 28 and 29)
                    // get a start code. Later pieces append only their payload, continuing the
                    // unit already begun.
                    if (packet.NaluType != 28 && packet.NaluType != 29 || packet.FragmentStart)
                    {
                        payloadBuffer.Append(Nalu.StartCode);
                        payloadBuffer.Append(payload.GetBytes());
                    }
                    else if (packet.NaluType == 28 || packet.NaluType == 29)
                    {
                        //not start, but NaLU fragment
                        payloadBuffer.Append(payload.Payload);
                    }
                }
            }
            return payloadBuffer;
        }
    }
}
