/*
 * Simulates a NAT's port mapping table. Outbound traffic from an internal address gets an external
 * port from a shuffled pool of 16384 ports. Inbound traffic to that port passes only if the
 * mapping's permission rules for the NAT mode admit the sender. Each mapping expires through its
 * own timer after Timeout milliseconds and calls back RemoveMapping, which returns its port to the
 * pool. AddMapping and RemoveMapping hold _MappingsLock while they touch the mappings and the
 * pool; GetMapping scans a snapshot copy.
 */
using System;
using System.Collections.Generic;

namespace VALMEBEX.IceLink
{
    internal class VirtualNat
    {
        #region Constants

        private const Int32 _MAP_PORT_MAX = 65535;
        private const Int32 _MAP_PORT_MIN = 49152;

        #endregion

        #region Fields

        private List<VirtualNatMapping> _Mappings = new List<VirtualNatMapping>();
        private object _MappingsLock = new object();
        /// <summary>
        /// One slot per port from 49152 to 65535, which is 16384 ports; a zero slot stands for a port
        /// that is taken.
        /// </summary>
        private Int32[] _MappedPorts = new Int32[16384];
        /// <summary>
        /// Slot of the most recently taken port; the next RetainPort search starts here.
        /// </summary>
        private Int32 _MappedPortIndex;

        #endregion

        #region Properties

        public VirtualNatMode Mode
        {
            get;
            private set;
        }

        public VirtualNatMapping[] Mappings
        {
            get {
                lock (_MappingsLock)
                {
                    return _Mappings.ToArray();
                }
            }
        }

        /// <summary>
        /// Lifetime in milliseconds of mappings created afterwards, set to 60000 by the
        /// constructor. Zero or less creates mappings without an expiry timer.
        /// </summary>
        public Int32 Timeout
        {
            get;
            set;
        }

        #endregion

        #region Constructors
        
        public VirtualNat(VirtualNatMode mode)
        {
            Mode = mode;
            Timeout = 60000;

            // set up pool of mapped ports
            for (int port = _MAP_PORT_MIN; port <= _MAP_PORT_MAX; port++)
            {
                _MappedPorts[port - _MAP_PORT_MIN] = port;
            }

            // shuffle pool
            int n = _MappedPorts.Length;
            // The loop walks n down from the pool size and swaps slot n with a slot k drawn from
            // LockedRandomizer, so ports are handed out in scrambled order rather than counting up
            // from 49152.
            while (n > 1)
            {
                int k = LockedRandomizer.Next(n--);
                int temp = _MappedPorts[n];
                _MappedPorts[n] = _MappedPorts[k];
                _MappedPorts[k] = temp;
            }
        }

        #endregion

        #region Methods

        /// <summary>
        /// A mapping for the same internal address is reused, with the same external port, when
        /// TryReuse allows it. Otherwise a new port is drawn and a new mapping is made with one
        /// permission for this external address. The lock makes the reuse check and the creation
        /// one step. RetainPort throws when the pool is empty.
        /// </summary>
        internal void AddMapping(out int port, String internalIPAddress, Int32 internalPort, String externalIPAddress, Int32 externalPort)
        {
            TransportAddress internalAddress = new TransportAddress(internalIPAddress, internalPort);
            TransportAddress externalAddress = new TransportAddress(externalIPAddress, externalPort);
            lock (_MappingsLock)
            {
                if (!ReuseMapping(out port, internalAddress, externalAddress))
                {
                    port = RetainPort();

                    var mapping = new VirtualNatMapping(Timeout, RemoveMapping);
                    mapping.InternalAddress = internalAddress;
                    mapping.Port = port;
                    mapping.AddExternalPermission(externalAddress, Mode);
                    _Mappings.Add(mapping);
                }
            }
        }

        private bool ReuseMapping(out int port, TransportAddress internalAddress, TransportAddress externalAddress)
        {
            foreach (var mapping in _Mappings)
            {
                if (mapping.TryReuse(internalAddress, externalAddress, Mode))
                {
                    port = mapping.Port;
                    return true;
                }
            }
            port = 0;
            return false;
        }

        private void RemoveMapping(VirtualNatMapping mapping)
        {
            lock (_MappingsLock)
            {
                if (_Mappings.Remove(mapping))
                {
                    ReleasePort(mapping.Port);
                }
            }
        }

        public bool GetMapping(int port, out string internalIPAddress, out int internalPort, String externalIPAddress, Int32 externalPort)
        {
            TransportAddress externalAddress = new TransportAddress(externalIPAddress, externalPort);
            var mappings = Mappings;
            foreach (var mapping in mappings)
            {
                if (mapping.Port == port)
                {
                    if (mapping.IsForwarding || mapping.CheckExternalPermission(externalAddress, Mode))
                    {
                        internalIPAddress = mapping.InternalAddress.IPAddress;
                        internalPort = mapping.InternalAddress.Port;
                        return true;
                    }
                }
            }
            internalIPAddress = null;
            internalPort = 0;
            return false;
        }

        /// <summary>
        /// Scans from _MappedPortIndex to the end and then wraps to the start, taking the first
        /// nonzero slot and zeroing it. Example: index 3, slots 3 and 4 are zero and slot 5 holds
        /// 50123, so the method returns 50123 and the index becomes 5.
        /// </summary>
        private Int32 RetainPort()
        {
            for (int x = _MappedPortIndex; x < _MappedPorts.Length; x++)
            {
                Int32 port = _MappedPorts[x];
                if (port > 0)
                {
                    _MappedPorts[x] = 0;
                    _MappedPortIndex = x;
                    return port;
                }
            }
            for (int x = 0; x < _MappedPortIndex; x++)
            {
                Int32 port = _MappedPorts[x];
                if (port > 0)
                {
                    _MappedPorts[x] = 0;
                    _MappedPortIndex = x;
                    return port;
                }
            }
            throw new Exception("All ports in use!");
        }

        /// <summary>
        /// Puts the port back in the first empty slot of the pool.
        /// </summary>
        private void ReleasePort(Int32 port)
        {
            for (int x = 0; x < _MappedPorts.Length; x++)
            {
                if (_MappedPorts[x] == 0)
                {
                    _MappedPorts[x] = port;
                    return;
                }
            }
        }

        #endregion
    }
}
