using System;
using System.Collections.Generic;

namespace VALMEBEX.IceLink.Virtual
{
    internal class ReceivePort
    {
        #region Fields

        /// <summary>
        /// Each packet type has its own queue, so a receiver waiting for one type never takes
        /// another. A type missing from this table throws when looked up.
        /// </summary>
        private Dictionary<PacketType, ReceiveList> _Lists = new Dictionary<PacketType, ReceiveList>
        {
            { PacketType.Data, new ReceiveList() },
            { PacketType.DataAck, new ReceiveList() },
            { PacketType.Connect, new ReceiveList() },
            { PacketType.ConnectAck, new ReceiveList() }
        };

        #endregion

        #region Methods

        public void Send(Packet packet)
        {
            _Lists[packet.Type].Send(packet);
        }

        public Packet Receive(int timeout, PacketType packetType)
        {
            return _Lists[packetType].Receive(timeout);
        }

        #endregion

    }
}
