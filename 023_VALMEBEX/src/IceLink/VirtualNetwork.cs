/*
 * A virtual LAN that is itself a device. It tracks its attached devices by address, hands out DHCP
 * addresses with last part 100–199 under its three-part prefix, and routes packets. A member's
 * packet goes straight to another member when its destination address is local. Otherwise, if this
 * network sits on an outer network, the NAT rewrites the source to this network's address and a
 * mapped port and the packet is passed outward. Packets arriving from the outer network are
 * translated back through the NAT to an internal device or dropped, and networks can nest because
 * a parent assigns this network's own address.
 */
using VALMEBEX.IceLink.Virtual;
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Sockets;

namespace VALMEBEX.IceLink
{
    internal class VirtualNetwork : VirtualDevice
    {
        #region Fields

        /// <summary>
        /// Keyed by the dotted address string from VirtualDevice.IPAddress.
        /// </summary>
        private Dictionary<string, VirtualDevice> _Devices = new Dictionary<string, VirtualDevice>();
        private object _DevicesLock = new object();

        /// <summary>
        /// Keyed by the last address part alone, as a string, since routed devices share this
        /// network's prefix; it detects address clashes and finds free DHCP addresses.
        /// </summary>
        private Dictionary<string, VirtualDevice> _Routes = new Dictionary<string, VirtualDevice>();
        private object _RoutesLock = new object();

        #endregion

        #region Properties

        public VirtualDevice[] Devices
        {
            get
            {
                var result = new List<VirtualDevice>();
                lock (_DevicesLock)
                {
                    foreach (var device in _Devices.Values)
                    {
                        result.Add(device);
                    }
                }
                return result.ToArray();
            }
        }

        public VirtualNat Nat
        {
            get;
            private set;
        }

        public VirtualNatMode NatMode
        {
            get
            {
                return Nat.Mode;
            }
        }

        public Int32 DhcpIPAddress1
        {
            get;
            private set;
        }

        public Int32 DhcpIPAddress2
        {
            get;
            private set;
        }

        public Int32 DhcpIPAddress3
        {
            get;
            private set;
        }

        public Int32 DhcpIPAddress4Start
        {
            get;
            private set;
        }

        public Int32 DhcpIPAddress4End
        {
            get;
            private set;
        }

        public Int32 InternalIPAddress1
        {
            get;
            internal set;
        }

        public Int32 InternalIPAddress2
        {
            get;
            internal set;
        }

        public Int32 InternalIPAddress3
        {
            get;
            internal set;
        }

        public Int32 InternalIPAddress4
        {
            get;
            internal set;
        }

        #endregion

        #region Constructors

        public VirtualNetwork() : this(VirtualNatMode.FullCone)
        {

        }

        /// <summary>
        /// Each omitted prefix part is drawn from LockedRandomizer.Next(256), so a network built
        /// with defaults gets a random prefix.
        /// </summary>
        public VirtualNetwork(VirtualNatMode natMode) : this(natMode, LockedRandomizer.Next(256))
        {

        }

        public VirtualNetwork(VirtualNatMode natMode, Int32 dhcpAddress1) : this(natMode, dhcpAddress1, LockedRandomizer.Next(256))
        {

        }

        public VirtualNetwork(VirtualNatMode natMode, Int32 dhcpAddress1, Int32 dhcpAddress2) : this(natMode, dhcpAddress1, dhcpAddress2, LockedRandomizer.Next(256))
        {

        }

        public VirtualNetwork(VirtualNatMode natMode, Int32 dhcpAddress1, Int32 dhcpAddress2, Int32 dhcpAddress3)
        {
            Nat = new VirtualNat(natMode);

            DhcpIPAddress1 = dhcpAddress1;
            DhcpIPAddress2 = dhcpAddress2;
            DhcpIPAddress3 = dhcpAddress3;
            DhcpIPAddress4Start = 100;
            DhcpIPAddress4End = 199;

            InternalIPAddress1 = dhcpAddress1;
            InternalIPAddress2 = dhcpAddress2;
            InternalIPAddress3 = dhcpAddress3;
            InternalIPAddress4 = 1;
        }

        #endregion

        #region Methods
        
        public VirtualAdapter AddAdapter()
        {
            return AddDevice(new VirtualAdapter());
        }

        /// <summary>
        /// The address must be assigned before registering because the device is stored under it.
        /// Dictionary.Add throws on a duplicate key, as when two static devices outside the prefix
        /// share an address.
        /// </summary>
        public TDevice AddDevice<TDevice>(TDevice device)
            where TDevice : VirtualDevice
        {
            if (device.Network != null)
            {
                throw new Exception("Device is currently attached to a network.");
            }
            MaybeAssignIP(device);

            lock (_DevicesLock)
            {
                _Devices.Add(device.IPAddress, device);
            }

            return device;
        }
        
        public bool RemoveDevice<TDevice>(TDevice device)
            where TDevice : VirtualDevice
        {
            lock (_DevicesLock)
            {
                if (!_Devices.Remove(device.IPAddress))
                {
                    return false;
                }
            }

            MaybeUnassignIP(device);
            return true;
        }

        /// <summary>
        /// For DHCP, the loop stops at the first free last part from 100 up; with 100 and 101 taken
        /// the device gets 102, and a full range throws. A static device gets a route and this
        /// network only when its prefix matches. A static device with another prefix keeps Network
        /// null but is still registered by AddDevice.
        /// </summary>
        private void MaybeAssignIP(VirtualDevice device)
        {
            lock (_RoutesLock)
            {
                if (device.UseDhcp)
                {
                    Int32 newIP = 0;
                    for (Int32 ip = DhcpIPAddress4Start; newIP == 0 && ip <= DhcpIPAddress4End; ip++)
                    {
                        if (_Routes.ContainsKey(ip.ToString()))
                        {
                            continue;
                        }
                        newIP = ip;
                    }
                    if (newIP == 0)
                    {
                        throw new Exception("No more DHCP addresses are available.");
                    }

                    device.SetAddressAndNetwork(DhcpIPAddress1, DhcpIPAddress2, DhcpIPAddress3, newIP, this);
                    _Routes[(newIP).ToString()] = device;
                }
                else
                {
                    if (device.IPAddress1 == DhcpIPAddress1 && device.IPAddress2 == DhcpIPAddress2 && device.IPAddress3 == DhcpIPAddress3)
                    {
                        if (_Routes.ContainsKey(device.IPAddress4.ToString()))
                        {
                            throw new Exception("Device IP address is already in use.");
                        }
                        device.Network = this;
                        _Routes[(device.IPAddress4).ToString()] = device;
                    }
                }
            }
        }

        private void MaybeUnassignIP(VirtualDevice device)
        {
            lock (_RoutesLock)
            {
                // The route is removed by the last address part alone, whatever the device's
                // prefix.
                _Routes.Remove(device.IPAddress4.ToString());

                if (device.UseDhcp)
                {
                    device.SetAddressAndNetwork(0, 0, 0, 0, null);
                }
                else
                {
                    device.Network = null;
                }
            }
        }

        /// <summary>
        /// Answers only for TCP and TLS, by whether an attached device has remoteIPAddress. The
        /// hostname and port are not consulted, and UDP gets false.
        /// </summary>
        public bool Connect(string remoteHostname, string remoteIPAddress, int remotePort, ProtocolType protocolType)
        {
            if (protocolType == ProtocolType.Tcp || protocolType == ProtocolType.Tls)
            {
                var devices = Devices;
                foreach (var device in devices) 
                {
                    if (device.IPAddress == remoteIPAddress)
                    {
                        return true;
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// Example: a member sending from port 50000 to an address not on this network gets a NAT
        /// port such as 52311, and the packet leaves with this network's address and source port
        /// 52311. Without an outer network, a non-local packet is dropped with false.
        /// </summary>
        protected override bool DoRaiseSend(Packet packet)
        {
            VirtualDevice device = GetDevice(packet.DestinationIPAddress);
            if (device != null)
            {
                device.ProcessSend(packet);
                return true;
            }
            if (Network != null)
            {
                int port = 0;
                Nat.AddMapping(out port, packet.SourceIPAddress, packet.SourcePort, packet.DestinationIPAddress, packet.DestinationPort);
                packet.SourceIPAddress = IPAddress;
                packet.SourcePort = port;
                return Network.RaiseSend(packet);                
            }
            return false;
        }

        /// <summary>
        /// The packet's destination port is the NAT's external port and its source is checked
        /// against that mapping's permissions. The destination is rewritten to the internal address
        /// and port before delivery. The method returns false when no mapping admits the sender or
        /// when no device holds the internal address.
        /// </summary>
        protected override bool DoProcessSend(Packet packet)
        {
            String internalIPAddress = null;
            Int32 internalPort = 0;
            if (Nat.GetMapping(packet.DestinationPort, out internalIPAddress, out internalPort, packet.SourceIPAddress, packet.SourcePort))
            {
                packet.DestinationIPAddress = internalIPAddress;
                packet.DestinationPort = internalPort;
                VirtualDevice device = GetDevice(packet.DestinationIPAddress);
                if (device != null)
                {
                    device.ProcessSend(packet);
                    return true;
                }
            }
            return false;
        }
        
        /// <summary>
        /// Returns null when no attached device has this address.
        /// </summary>
        private VirtualDevice GetDevice(String ipAddress)
        {
            VirtualDevice device = null;
            lock (_DevicesLock)
            {
                _Devices.TryGetValue(ipAddress, out device);
            }
            return device;
        }

        #endregion
    }
}
