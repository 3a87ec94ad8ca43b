/*
 * Collects H.264 RTP payloads into frames keyed by RTP timestamp and returns an assembled buffer
 * once a frame is complete. Add wraps the payload, tags it with the RTP marker and the caller's
 * sequence number, then joins the pending Frame for that timestamp, assembles at once, or starts a
 * new pending Frame. Each ClearAged call ages every pending frame by one and drops those reaching
 * Frame.MaxAge; with the default of 2, a frame is dropped on the second call.
 */
using System.Collections.Generic;

namespace VALMEBEX.IceLink.H264
{
    [System.Runtime.InteropServices.ComVisible(true)]
    public class Accumulator
    {
        public int ClearAged()
        {
            // Keys are copied first because removing from the dictionary while enumerating its
            // Keys throws.
            var keys = new List<string>();
            foreach (var key in H264FrameMap.Keys)
            {
                keys.Add(key);
            }

            int count = 0;
            foreach (var key in keys)
            {
                var frame = H264FrameMap[key];
                frame.IncreaseAge();
                if (frame.IsAged)
                {
                    H264FrameMap.Remove(key);
                    count++;
                }
            }
            // Number of frames dropped by this call.
            return count;
        }

        private Dictionary<string, Frame> H264FrameMap = new Dictionary<string, Frame>();

        public DataBuffer Add(RtpPacket rtpPacket, long sequenceNumber, out long newSequenceNumber)
        {
            // Stays the input value unless a frame is assembled; then it becomes that frame's
            // highest sequence number.
            newSequenceNumber = sequenceNumber;
            var packet = ExtractH264(rtpPacket, sequenceNumber);
            var timestamp = rtpPacket.Timestamp;
            // Packets of one frame share an RTP timestamp, so its string form groups them.
            string key = timestamp.ToString();
            // Packet.Wrap gave nothing for this payload, so the packet is ignored.
            if (packet == null)
            {
                return null;
            }

            Frame frame = null;
            if (H264FrameMap.TryGetValue(key, out frame))
            {
                frame.Add(packet);
                if (frame.IsComplete)
                {
                    H264FrameMap.Remove(key);
                    return frame.Assemble(out newSequenceNumber);
                }
            }
            else if (packet.Last || packet.FragmentEnd)
            {
                // With no pending frame, a packet that ends the frame or a fragment is assembled
                // alone and never stored.
                return new Frame(packet).Assemble(out newSequenceNumber);
            }
            else
            {
                H264FrameMap[key] = new Frame(packet);
            }
            return null;
        }

        private Packet ExtractH264(RtpPacket rtpPacket, long sequenceNumber)
        {
            var packet = Packet.Wrap(rtpPacket.Payload);
            if (packet == null)
            {
                return null;
            }
            packet.Last = rtpPacket.Marker;
            packet.SequenceNumber = sequenceNumber;
            return packet;
        }
    }
}
