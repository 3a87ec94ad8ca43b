/*
 * Simulates a host on a virtual network: it reserves local ports per protocol, passes outgoing
 * packets to its network, and queues delivered packets in per-connection receive ports that
 * callers read from. Outgoing packets go through Send, then the base RaiseSend, then DoRaiseSend
 * and Network.RaiseSend. Incoming packets arrive through the base ProcessSend and DoProcessSend
 * and land in a ReceivePort, which Receive then drains. All bind overloads share one key space in
 * which TLS counts as TCP.
 */
using VALMEBEX.IceLink.Virtual;
using System;
namespace VALMEBEX.IceLink
{
    internal class VirtualAdapter : VirtualDevice
    {
        #region Fields

        /// <summary>
        /// Reserved "protocol-port" keys; the stored objects are placeholders and only the key's
        /// presence matters, so TryAdd makes a second bind of the same key fail.
        /// </summary>
        private ManagedConcurrentDictionary<string, object> _BoundPorts = new ManagedConcurrentDictionary<string, object>();
        private System.Collections.Generic.Dictionary<string, ReceivePort> _ReceivePorts = new System.Collections.Generic.Dictionary<string, ReceivePort>();
        private object _ReceivePortsLock = new object();

        #endregion

        #region Methods

        /// <summary>
        /// Takes the lowest free port in the dynamic range 49152–65535 by trying each one in turn,
        /// and returns 0 once all 16384 are taken; the six-argument Bind reports that 0 as
        /// address-in-use.
        /// </summary>
        public int Bind(ProtocolType type)
        {
            for (int port = 49152; port <= 65535; port++)
            {
                if (Bind(type, port))
                {
                    return port;
                }
            }
            return 0;
        }

        public bool Bind(ProtocolType type, int port)
        {
            return _BoundPorts.TryAdd(GetKey(type, port), new object());
        }

        public bool Unbind(ProtocolType type, int port)
        {
            object v = null;
            return _BoundPorts.TryRemove(GetKey(type, port), out v);
        }

        /// <summary>
        /// Folding Tls into Tcp gives, for example, "Tcp-50000" for both a TCP bind and a TLS bind
        /// of port 50000, so the two conflict.
        /// </summary>
        private String GetKey(ProtocolType type, int port)
        {
            if (type == ProtocolType.Tls)
            {
                type = ProtocolType.Tcp;
            }
            return String.Format("{0}-{1}", type.ToString(), port.ToString());
        }

        protected override bool DoRaiseSend(Packet packet)
        {
            if (Network != null)
            {
                return Network.RaiseSend(packet);
            }
            return false;
        }

        /// <summary>
        /// Connect packets and every UDP packet go to the wildcard queue, whose remote part is the
        /// "null" address and port 0, so a listener can take them from any peer. Other TCP packets
        /// go to the queue for their exact source address and port, which keeps each connection's
        /// stream apart. The method returns true for every packet.
        /// </summary>
        protected override bool DoProcessSend(Packet packet)
        {
            if (packet.Type == PacketType.Connect || packet.ProtocolType == ProtocolType.Udp)
            {
                GetReceivePort(packet.DestinationPort, null, 0, packet.ProtocolType).Send(packet);
            }
            else
            {
                GetReceivePort(packet.DestinationPort, packet.SourceIPAddress, packet.SourcePort, packet.ProtocolType).Send(packet);
            }
            return true;
        }

        public bool Send(Packet packet)
        {
            return RaiseSend(packet);
        }

        public Packet Receive(int port, string remoteIPAddress, int remotePort, ProtocolType protocolType, int timeout, PacketType packetType)
        {
            return GetReceivePort(port, remoteIPAddress, remotePort, protocolType).Receive(timeout, packetType);
        }

        private ReceivePort GetReceivePort(int port, string remoteIPAddress, int remotePort, ProtocolType protocolType)
        {
            if (remoteIPAddress == null)
            {
                remoteIPAddress = "null";
            }
            string key = String.Format("{0}-{1}-{2}-{3}-{4}", IPAddress, port.ToString(), remoteIPAddress, remotePort.ToString(), protocolType.ToString());
            ReceivePort receivePort = null;
            lock (_ReceivePortsLock)
            {
                if (!_ReceivePorts.TryGetValue(key, out receivePort))
                {
                    _ReceivePorts[key] = receivePort = new ReceivePort();
                }
            }
            return receivePort;
        }
        /// <summary>
        /// A null ipAddress means this adapter's own address, and any other address fails with
        /// addressInUse false. A port of zero or less asks for an automatic port. A taken or
        /// exhausted port fails with addressInUse true.
        /// </summary>
        public bool Bind(ProtocolType protocolType, string ipAddress, int port, out bool addressInUse, out string localIPAddress, out int localPort)
        {
            if(ipAddress == null)
            {
                ipAddress = IPAddress;
            }
            if (ipAddress != IPAddress)
            {
                addressInUse = false;
                localIPAddress = null;
                localPort = 0;
                return false;
            }
            if (port <= 0)
            {
                port = Bind(protocolType);
                if (port <= 0)
                {
                    addressInUse = true;
                    localIPAddress = null;
                    localPort = 0;
                    return false;
                }
            }
            else if (!Bind(protocolType, port))
            {
                addressInUse = true;
                localIPAddress = null;
                localPort = 0;
                return false;
            }
            addressInUse = false;
            localIPAddress = ipAddress;
            localPort = port;
            return true;
        }

        #endregion
    }
}
