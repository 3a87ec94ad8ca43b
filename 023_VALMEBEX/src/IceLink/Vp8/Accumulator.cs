/*
 * Reassembles VP8 frames split across RTP packets, grouping fragments by RTP timestamp. Add wraps
 * each payload as a Fragment whose First comes from the VP8 start-of-partition flag and whose Last
 * comes from the RTP marker. A fragment that is both is returned at once; any other fragment joins
 * or starts an Assembler, whose joined buffer is returned once complete. ClearAged ages each
 * pending Assembler per call and drops those reaching Assembler.MaxAge, and ClearAll drops all of
 * them.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace VALMEBEX.IceLink.Vp8
{
    internal class Accumulator
    {
        public int ClearAged()
        {
            // Keys are copied first because removing entries while enumerating Keys throws.
            var keys = new List<string>();
            foreach (var key in FragmentedPacketsMap.Keys)
            {
                keys.Add(key);
            }

            int count = 0;
            foreach (var key in keys)
            {
                var assembler = FragmentedPacketsMap[key];
                assembler.IncreaseAge();
                if (assembler.IsAged)
                {
                    FragmentedPacketsMap.Remove(key);
                    count++;
                }
            }
            return count;
        }

        public void ClearAll()
        {
            FragmentedPacketsMap.Clear();
        }

        private Dictionary<string, Assembler> FragmentedPacketsMap = new Dictionary<string, Assembler>();

        public DataBuffer Add(RtpPacket rtpPacket, long sequenceNumber, out long newSequenceNumber)
        {
            // Changed only when an Assembler completes; then it is that frame's highest sequence
            // number.
            newSequenceNumber = sequenceNumber;

            var fragment = ExtractFragment(rtpPacket, sequenceNumber);
            // A single-packet frame skips the map entirely and keeps the input sequence number.
            if (fragment.First && fragment.Last)
            {
                return fragment.Buffer;
            }

            // try to get assembler by timestamp
            var timestamp = rtpPacket.Timestamp;
            // Fragments of one frame share an RTP timestamp, which becomes the map key.
            string key = timestamp.ToString();

            Assembler assembler = null;
            if (FragmentedPacketsMap.TryGetValue(key, out assembler))
            {
                // found matching assembler
                assembler.Add(fragment);
                if (assembler.IsComplete)
                {
                    // assembly complete
                    FragmentedPacketsMap.Remove(key);
                    // The entry is removed, so a late packet with this timestamp starts a new
                    // Assembler instead of rejoining this one.
                    return assembler.Assemble(out newSequenceNumber);
                }
            }
            else
            {
                // no assembler
                FragmentedPacketsMap[key] = new Assembler(fragment);
            }

            // not ready
            return null;
        }

        /// <summary>
        /// First marks the start of a VP8 partition, and Last is the RTP marker bit.
        /// </summary>
        private Fragment ExtractFragment(RtpPacket rtpPacket, long sequenceNumber)
        {
            var packet = Packet.Wrap(rtpPacket.Payload);
            return new Fragment
            {
                First = packet.StartOfPartition,
                Last = rtpPacket.Marker,
                SequenceNumber = sequenceNumber,
                Buffer = packet.Payload
            };
        }
    }
}
