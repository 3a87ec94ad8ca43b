using System;
using System.Collections.Generic;

namespace VALMEBEX.IceLink.Vp9
{
    /// <summary>
    /// Creates new instances of an accumulator structure.
    /// </summary>
    /// <module>VALMEBEX.IceLink</module>
    class Accumulator
    {
        /// <summary>
        /// Default population for the fragmented packets map.
        /// </summary>
        /// <module>VALMEBEX.IceLink</module>
        private Dictionary<string, Assembler> FragmentedPacketsMap = new Dictionary<string, Assembler>();

        /// <summary>
        /// Clears out the memory accumulator when aged.
        /// </summary>
        /// <module>VALMEBEX.IceLink</module>
        public int ClearAged()
        {
            // The keys are copied first because entries are removed during the loop, and a
            // Dictionary cannot be changed while its keys are being enumerated.
            List<string> keys = new List<string>();

            foreach (String key in FragmentedPacketsMap.Keys)
            {
                keys.Add(key);
            }

            int count = 0;
            foreach (string key in keys)
            {
                Assembler fragmentedPacket = FragmentedPacketsMap[key];
                // Each call ages every pending frame by one. With MaxAge 2, a frame still
                // incomplete after two calls is discarded.
                fragmentedPacket.IncreaseAge();
                if (fragmentedPacket.IsAged)
                {
                    FragmentedPacketsMap.Remove(key);
                    count++;
                }
            }

            return count;
        }

        /// <summary>
        /// Clears out the fragmented packets memory accumulators.
        /// </summary>
        /// <module>VALMEBEX.IceLink</module>
        public void ClearAll()
        {
            FragmentedPacketsMap.Clear();
        }
        
        /// <summary>
        /// Adds a new accumulation of pieces.
        /// </summary>
        /// <param name="rtpPacket">The RtpPacket to accumulate pieces for.</param>
        /// <param name="sequenceNumber">The sequence number of the RtpPacket.</param>
        /// <param name="newSequenceNumber">Will contain the RtpPacket's sequence number.</param>
        /// <module>VALMEBEX.IceLink</module>
        public DataBuffer Add(RtpPacket rtpPacket, long sequenceNumber, out long newSequenceNumber)
        {
            newSequenceNumber = sequenceNumber;
            Fragment fragment = ExtractFragment(rtpPacket, sequenceNumber);

            // check for important extreme cases
            if (fragment.First && fragment.Last)
            {
                // A fragment marked both first and last is a whole frame. It bypasses the map, and
                // newSequenceNumber stays as the packet's own number.
                return fragment.Buffer;
            }

            // Fragments are grouped by RTP timestamp, so every packet of one frame must share the
            // same timestamp.
            String strTimestamp = rtpPacket.Timestamp.ToString();

            Assembler fragmentedPacket = null;
            if (FragmentedPacketsMap.TryGetValue(strTimestamp, out fragmentedPacket))
            {
                fragmentedPacket.Add(fragment);
                if (fragmentedPacket.IsComplete)
                {
                    FragmentedPacketsMap.Remove(strTimestamp);
                    // On completion, newSequenceNumber becomes the highest sequence number among
                    // the fragments, not the current packet's number.
                    return fragmentedPacket.Assemble(out newSequenceNumber);
                }
            }
            else
            {
                // A new frame's first fragment only starts an Assembler here and is not checked
                // for completion. A frame of exactly one first-and-last fragment never reaches
                // this branch.
                FragmentedPacketsMap[strTimestamp] = new Assembler(fragment);
            }

            return null;
        }
        
		/// <summary>
		/// Creates new instance of new Fragment.
		/// </summary>
		/// <param name="rtpPacket">RtpPacket used to extract data for the new Fragment.</param>
		/// <param name="sequenceNumber">Sequence number for the Fragment.</param>
		/// <returns>Fragment.</returns>
		/// <module>VALMEBEX.IceLink</module>
        private Fragment ExtractFragment(RtpPacket rtpPacket, long sequenceNumber)
        {
            // First comes from the payload's start-of-layer-frame flag, and Last comes from the
            // RTP marker bit.
            Packet packet = Packet.Wrap(rtpPacket.Payload);
            return new Fragment()
            {
                First = packet.StartOfLayerFrame,
                Last = rtpPacket.Marker,
                SequenceNumber = sequenceNumber,
                Buffer = packet.Payload
            };
        }
    }
}
