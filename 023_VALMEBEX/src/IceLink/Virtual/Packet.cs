using System;

namespace VALMEBEX.IceLink.Virtual
{
    internal class Packet
    {
        #region Properties

        public ProtocolType ProtocolType { get; set; }

        public string SourceIPAddress { get; set; }

        public int SourcePort { get; set; }

        public string DestinationHostname { get; set; }

        public string DestinationIPAddress { get; set; }

        public int DestinationPort { get; set; }

        public PacketType Type { get; set; }

        public DataBuffer Payload { get; set; }

        public long SendTimestamp { get; set; }

        public long MinReceiveTimestamp { get; set; }

        /// <summary>
        /// Delay is in milliseconds and is set once, at construction. Zero means the packet can be
        /// received immediately.
        /// </summary>
        public int Delay { get; private set; }
        
        #endregion

        #region Lifecycle

        public Packet()
            : this(0)
        {
        }

        public Packet(int delay)
        {
            Type = PacketType.Data;
            Delay = delay;
        }

        #endregion

        #region Helpers
        
        /// <summary>
        /// A delayed packet becomes ready once the stopwatch reaches its MinReceiveTimestamp.
        /// </summary>
        public bool ReadyForReceive
        {
            get
            {
                if (Delay == 0)
                    return true;
                if (MinReceiveTimestamp > ManagedStopwatch.GetTimestamp())
                    return false;
                return true;
            }
        }

        public override string ToString()
        {
            return String.Format("{0}:{1} -> {2}:{3} ({4} {5})",
                SourceIPAddress, SourcePort, DestinationIPAddress, DestinationPort, ProtocolType.ToString().ToUpper(), Type.ToString().ToLower());
        }

        #endregion
    }
}
