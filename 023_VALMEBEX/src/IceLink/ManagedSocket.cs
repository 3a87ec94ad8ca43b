/*
 * Defines the contract for a socket. Subclasses report the address family, local address and port
 * and whether the socket is closed, and they implement Bind and Close. PublicIPAddress and
 * AdapterSpeed are plain settable values that the base class does not check.
 */
using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    [ComVisible(true)]
    public abstract class ManagedSocket
    {
        public String PublicIPAddress
        {
            get;
            set;
        }

        public long AdapterSpeed
        {
            get;
            set;
        }

        public abstract bool IPv6
        {
            get;
        }

        public abstract bool IsClosed
        {
            get;
        }

        public abstract int LocalPort
        {
            get;
        }

        public abstract string LocalIPAddress
        {
            get;
        }

        public abstract void Close();

        public abstract bool Bind(string ipAddress, int port, out bool addressInUse);
    }
}
