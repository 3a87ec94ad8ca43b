/*
 * Base for everything attached to a virtual network, including networks themselves. It holds a
 * four-part address, the owning network and whether that address comes from DHCP. RaiseSend
 * carries a packet outward from the device and ProcessSend delivers a packet arriving at it; each
 * subclass supplies both steps. A network sets or clears the address and the network together
 * through SetAddressAndNetwork.
 */
using VALMEBEX.IceLink.Virtual;
using System;

namespace VALMEBEX.IceLink
{
    internal abstract class VirtualDevice
    {
        #region Properties
        
        public VirtualNetwork Network
        {
            get;
            internal set;
        }

        public Int32 IPAddress1
        {
            get;
            internal set;
        }

        public Int32 IPAddress2
        {
            get;
            internal set;
        }

        public Int32 IPAddress3
        {
            get;
            internal set;
        }

        public Int32 IPAddress4
        {
            get;
            internal set;
        }

        /// <summary>
        /// Fixed by the constructor: true for the parameterless one, false for the one that takes
        /// an address.
        /// </summary>
        public Boolean UseDhcp
        {
            get;
            private set;
        }

        public String IPAddress
        {
            get
            {
                return String.Format("{0}.{1}.{2}.{3}", IPAddress1.ToString(), IPAddress2.ToString(), IPAddress3.ToString(), IPAddress4.ToString());
            }
        }

        #endregion

        #region Locks

        private Object StateLock = new Object();

        #endregion

        #region Constructors
        
        public VirtualDevice()
        {
            UseDhcp = true;
        }

        public VirtualDevice(Int32 ipAddress1, Int32 ipAddress2, Int32 ipAddress3, Int32 ipAddress4)
        {
            UseDhcp = false;
            IPAddress1 = ipAddress1;
            IPAddress2 = ipAddress2;
            IPAddress3 = ipAddress3;
            IPAddress4 = ipAddress4;
        }

        #endregion

        #region Methods
        
        /// <summary>
        /// The lock keeps the four parts and the network changing as one step.
        /// </summary>
        internal void SetAddressAndNetwork(Int32 ipAddress1, Int32 ipAddress2, Int32 ipAddress3, Int32 ipAddress4, VirtualNetwork network)
        {
            lock (StateLock)
            {
                IPAddress1 = ipAddress1;
                IPAddress2 = ipAddress2;
                IPAddress3 = ipAddress3;
                IPAddress4 = ipAddress4;
                Network = network;
            }
        }
        
        internal bool RaiseSend(Packet packet)
        {
            return DoRaiseSend(packet);
        }

        internal bool ProcessSend(Packet packet)
        {
            return DoProcessSend(packet);
        }

        protected abstract bool DoRaiseSend(Packet packet);

        protected abstract bool DoProcessSend(Packet packet);

        public override string ToString()
        {
            return IPAddress;
        }
        #endregion
    }
}
