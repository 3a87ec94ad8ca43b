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
                // Waiters are woken on every packet, so they can wait for a delayed one to become
                // ready.
                _Condition.PulseAll();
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
                long start = ManagedStopwatch.GetTimestamp();
                // After a wake-up, the ready flag is checked again. The wait is cut short when the
                // packet at the end becomes ready.
                while (!PacketReadyForReceive)
                {
                    long now = ManagedStopwatch.GetTimestamp();
                    long waitTicks = -1;
                    if (timeout >= 0)
                    {
                        waitTicks = start + (long)timeout * Constants.TicksPerMillisecond - now;
                        if (waitTicks <= 0)
                            break;
                    }
                    if (_Packets.Count > 0)
                    {
                        long readyTicks = _Packets[_Packets.Count - 1].MinReceiveTimestamp - now;
                        if (waitTicks < 0 || readyTicks < waitTicks)
                            waitTicks = readyTicks;
                    }
                    int waitMs = -1;
                    if (waitTicks >= 0)
                    {
                        long ms = (waitTicks + Constants.TicksPerMillisecond - 1) / Constants.TicksPerMillisecond;
                        waitMs = ms < 1 ? 1 : (ms > int.MaxValue ? int.MaxValue : (int)ms);
                    }
                    _Condition.Halt(waitMs);
                }
                if (PacketReadyForReceive)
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
