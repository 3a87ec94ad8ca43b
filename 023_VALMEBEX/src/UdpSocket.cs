/*
 * Defines the argument objects for UDP send and receive requests, and the results passed back to
 * their success, failure and complete callbacks. Request types carry a caller State and three
 * SingleAction callbacks. Result types derive from UdpOutputArgs, which adds the UdpSocket
 * involved and that State. Send results repeat the buffer, address and port, and receive success
 * adds the remote endpoint and a discarded packet count. All of them inherit the dynamic property
 * bag from Dynamic.
 */
using System;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography;
using VALMEBEX;

namespace VALMEBEX
{
    /// <summary>
    /// Common base of the UDP result types; Socket and State are plain settable properties, so
    /// whoever raises the callback fills them in.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public abstract class UdpOutputArgs : Dynamic
    {
        public UdpSocket Socket { get; set; }
        public object State { get; set; }
    }

    [System.Runtime.InteropServices.ComVisible(true)]
    public class UdpSendArgs : Dynamic
    {
        public byte[] Buffer { get; set; }
        public string IPAddress { get; set; }
        public int Port { get; set; }
        public object State { get; set; }
        public SingleAction<UdpSendSuccessArgs> OnSuccess { get; set; }
        public SingleAction<UdpSendFailureArgs> OnFailure { get; set; }
        public SingleAction<UdpSendCompleteArgs> OnComplete { get; set; }
        /// <summary>
        /// Buffer and address are checked for null up front and throw a plain Exception; port and
        /// state are stored unchecked, so a port outside 0 to 65535 is not caught here.
        /// </summary>
        public UdpSendArgs(byte[] buffer, string ipAddress, int port, object state)
        {
            if (buffer == null) 
                throw new Exception("buffer cannot be null.");
            if (ipAddress == null) 
                throw new Exception("ipAddress cannot be null.");
            // The array is stored as given, not copied, so changing it afterwards changes what
            // this request holds.
            Buffer = buffer;
            IPAddress = ipAddress;
            Port = port;
            State = state;
        }
    }

    [System.Runtime.InteropServices.ComVisible(true)]
    public class UdpSendSuccessArgs : UdpOutputArgs
    {
        public byte[] Buffer { get; set; }
        public string IPAddress { get; set; }
        public int Port { get; set; }
    }

    [System.Runtime.InteropServices.ComVisible(true)]
    public class UdpSendFailureArgs : UdpOutputArgs
    {
        public byte[] Buffer { get; set; }
        public string IPAddress { get; set; }
        public int Port { get; set; }
        public Exception Exception { get; set; }
    }

    [System.Runtime.InteropServices.ComVisible(true)]
    public class UdpSendCompleteArgs : UdpOutputArgs
    {
        public byte[] Buffer { get; set; }
        public string IPAddress { get; set; }
        public int Port { get; set; }
    }

    [System.Runtime.InteropServices.ComVisible(true)]
    public class UdpReceiveArgs : Dynamic
    {
        public object State { get; set; }
        public SingleAction<UdpReceiveSuccessArgs> OnSuccess { get; set; }
        public SingleAction<UdpReceiveFailureArgs> OnFailure { get; set; }
        public SingleAction<UdpReceiveCompleteArgs> OnComplete { get; set; }

        /// <summary>
        /// State is an object that will be passed directly through the receive process 
        /// to the success, failure, and complete situations.
        /// </summary>
        /// <param name="state"></param>
        public UdpReceiveArgs(object state) 
        {
            State = state;
        }
    }

    [System.Runtime.InteropServices.ComVisible(true)]
    public class UdpReceiveSuccessArgs : UdpOutputArgs
    {
        public byte[] Buffer { get; set; }
        public string RemoteIPAddress { get; set; }
        public int RemotePort { get; set; }
        public int DiscardedPacketCount { get; set; }
    }

    [System.Runtime.InteropServices.ComVisible(true)]
    public class UdpReceiveFailureArgs : UdpOutputArgs
    {
        public Exception Exception { get; set; }
    }

    [System.Runtime.InteropServices.ComVisible(true)]
    public class UdpReceiveCompleteArgs : UdpOutputArgs
    {
    }
}
