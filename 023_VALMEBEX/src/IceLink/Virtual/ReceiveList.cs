using System.Collections.Generic;

namespace VALMEBEX.IceLink.Virtual
{
    /// <summary>
    /// A delay-ordered packet queue. The list is sorted so that the packet due soonest is at the
    /// end, and receivers take only from the end.
    /// </summary>
    internal class ReceiveList
    {
        #region Fields

        private ManagedCondition _Condition = new ManagedCondition();

        private List<Packet> _Packets = new List<Packet>();

        #endregion

        #region Properties

        private bool PacketReadyForReceive
        {
            get
            {
                if (_Packets.Count == 0)
                    return false;
                // Only the last packet is checked, because it has the earliest release time.
                return _Packets[_Packets.Count - 1].ReadyForReceive;
            }
        }

        #endregion

        #region Lifecycle

        public ReceiveList()
        {
        }

        #endregion

        #region Methods

        public void Send(Packet packet)
        {
            lock (_Condition)
            {
                packet.SendTimestamp = ManagedStopwatch.GetTimestamp();
                // A packet with zero delay keeps a release time of 0, so it sorts to the receiving
                // end and is always ready.
                if (packet.Delay > 0)
                    packet.MinReceiveTimestamp = packet.SendTimestamp + packet.Delay * Constants.TicksPerMillisecond;

                _Packets.Add(packet);
                // The list is fully resorted on every send. Entries with the same release time
                // leave in send order.
                Sort.QuickSort(_Packets, ComparePackets);
                // Waiters are woken only when the head packet is ready. A delayed packet does not
                // wake anyone by itself.
                if (PacketReadyForReceive)
                    _Condition.Pulse();
            }
        }

        private CompareResult ComparePackets(Packet packet1, Packet packet2)
        {
            if (packet1.MinReceiveTimestamp < packet2.MinReceiveTimestamp)
                return CompareResult.Positive;
            else if (packet1.MinReceiveTimestamp > packet2.MinReceiveTimestamp)
                return CompareResult.Negative;
            else if (packet1.SendTimestamp < packet2.SendTimestamp)
                return CompareResult.Positive;
            else if (packet1.SendTimestamp > packet2.SendTimestamp)
                return CompareResult.Negative;
            else
                return CompareResult.Equal;
        }

        public Packet Receive(int timeout)
        {
            lock (_Condition)
            {
                if (PacketReadyForReceive)
                    return GetPacket();
                // After a wake-up, the packet is taken without checking the ready flag again.
                if (_Condition.Halt(timeout))
                    return GetPacket();
            }
            // Null means no packet became ready within the timeout.
            return null;
        }

        private Packet GetPacket()
        {
            int index = _Packets.Count - 1;
            var packet = _Packets[index];
            _Packets.RemoveAt(index);
            return packet;
        }

        #endregion
    }
}
