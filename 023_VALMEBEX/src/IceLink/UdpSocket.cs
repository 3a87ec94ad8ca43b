/*
 * Wraps a .NET UDP socket for a single address family and sets it up in the constructor: it
 * switches to non-blocking mode, optionally turns off connection-reset reporting through
 * IOControl, and tries the largest send and receive buffers it can, halving from static defaults.
 * After setup it raises a static creation event. Callers then Bind to a local address, Send
 * datagrams to IP and port pairs that must match the socket's family, and call ReceiveAsync once
 * for each datagram they want. Send reports failures as Error values, Bind returns false with an
 * address-in-use flag, and ReceiveAsync uses its failure callback. Close runs its body only once
 * and is guarded by a lock; after it, sends fail and the local address and port getters return
 * their last cached values. Static settings (buffer defaults, DSCP and IOControl flags) are shared
 * by every instance, and some of them switch themselves off process-wide when the platform rejects
 * them.
 */
using System;
using System.Net;
using System.Net.Sockets;
using System.Diagnostics.CodeAnalysis;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// A UDP network socket.
    /// </summary>
    [ComVisible(true)]
    [SuppressMessage("Microsoft.Design", "CA1063")]
    public class UdpSocket : DatagramSocket
    {
        private static ILog _Log = Log.GetLogger(typeof(UdpSocket));

        /// <summary>
        /// Read only in the constructor as the start of the halving search, so changing it affects
        /// only sockets created afterwards; values below 2048 are raised to 2048.
        /// </summary>
        private static int _DefaultReceiveBufferSize = 1048576;
        /// <summary>
        /// Used the same way for the send buffer search.
        /// </summary>
        private static int _DefaultSendBufferSize = 1048576;

        /// <summary>
        /// The default size (in bytes) of the receive buffer when creating UDP sockets.
        /// Larger receive buffers are used to limit packet loss in high-bandwidth scenarios.
        /// This setting can be decreased to reduce memory usage.
        /// </summary>
        public static int DefaultReceiveBufferSize
        {
            get { return _DefaultReceiveBufferSize; }
            set { _DefaultReceiveBufferSize = value; }
        }

        /// <summary>
        /// The default size (in bytes) of the send buffer when creating UDP sockets.
        /// Larger send buffers are used to limit packet loss in high-bandwidth scenarios.
        /// This setting can be decreased to reduce memory usage.
        /// </summary>
        public static int DefaultSendBufferSize
        {
            get { return _DefaultSendBufferSize; }
            set { _DefaultSendBufferSize = value; }
        }

        /// <summary>
        /// Close writes _IsClosed only while holding this lock, and IsClosed reads it under the
        /// same lock; LocalPort, LocalIPAddress and the receive callback read the volatile field
        /// directly.
        /// </summary>
        private object _IsClosedLock = new object();
        private volatile bool _IsClosed;

        /// <inheritdoc />
        public override bool IsClosed
        {
            get
            {
                lock (_IsClosedLock)
                {
                    return _IsClosed;
                }
            }
        }

        /// <inheritdoc />
        public override int MaxQueuedPackets { get; set; }


        /// <summary>
        /// IPAddress.Parse throws if the string is not a literal IPv4 or IPv6 address; host names
        /// are not resolved here.
        /// </summary>
        private static bool IsIPv6(string ipAddress)
        {
            IPAddress address = IPAddress.Parse(ipAddress);
            return (address.AddressFamily == AddressFamily.InterNetworkV6);
        }


        private bool _IPv6;
        /// <inheritdoc />
        public override bool IPv6 => _IPv6;

        /// <summary>
        /// Cached port that starts at 0 and is refreshed on each read while the socket is open, so
        /// after Close the getter keeps returning the port last seen.
        /// </summary>
        private int _LocalPort;
        /// <inheritdoc />
        public override int LocalPort
        {
            get
            {
                // Any exception while reading the local endpoint is swallowed, and the cached
                // value is returned instead.
                try
                {
                    Socket socket = Socket;
                    if (socket != null && !_IsClosed)
                    {
                        _LocalPort = ((IPEndPoint)socket.LocalEndPoint).Port;
                    }
                }
                catch (Exception) { }
                return _LocalPort;
            }
        }

        private string _LocalIPAddress;
        /// <inheritdoc />
        public override string LocalIPAddress
        {
            get
            {
                try
                {
                    Socket socket = Socket;
                    if (socket != null && !_IsClosed)
                    {
                        _LocalIPAddress = ((IPEndPoint)socket.LocalEndPoint).Address.ToString();
                    }
                }
                catch (Exception) { }
                return _LocalIPAddress;
            }
        }

        /// <summary>
        /// The underlying Berkeley sockets socket.
        /// </summary>
        public Socket Socket { get; private set; }


        /// <summary>
        /// The <c>DisableSocketIOControl</c> flag allows the control commonly sent by the receiver of an unsolicited packet
        /// to the sender to be disabled. This can in some cases prevent a SocketException when the network
        /// stack sends ICMP host or port unreachable messages to the sender. Please be careful when using this flag, however
        /// as disabling this feature can compromise usefulness of established connections to bubble broken
        /// connections to the application layer.
        /// </summary>
        public static bool DisableSocketIOControl { get; set; }

        /// <summary>
        /// Raised when a socket is created.
        /// </summary>
        public static event Action1<UdpSocket> OnSocketCreated;

        private void RaiseSocketCreated()
        {
            // Copying the static event to a local means a handler removed on another thread
            // between the null check and the call cannot cause a null delegate to be invoked.
            var handler = OnSocketCreated;
            if (handler != null)
            {
                handler(this);
            }
        }

        /// <summary>
        /// Create a UDP socket.
        /// </summary>
        public UdpSocket(bool ipv6)
        {
            // Must be set before the Socket is created, because the IPv6 property read on that
            // line picks the address family.
            _IPv6 = ipv6;
            if (ipv6)
            {
                _LocalIPAddress = "::";
            }
            else
            {
                _LocalIPAddress = "0.0.0.0";
            }
            _LocalPort = 0;
            Socket = new Socket((IPv6) ? AddressFamily.InterNetworkV6 : AddressFamily.InterNetwork, SocketType.Dgram, System.Net.Sockets.ProtocolType.Udp);
            MaxQueuedPackets = -1;

            try
            {
                // A failure to enter non-blocking mode is ignored; the socket is then used only
                // through SendTo and the Begin/End receive calls.
                Socket.Blocking = false;
            }
            catch { }

            // disable "incoming ICMP broke UDP routine" by CLIENT on communication with not operating or misconfigured server
            // http://twistedmatrix.com/trac/ticket/1199
            // http://support.microsoft.com/kb/263823
            if (!DisableSocketIOControl)
            {
                // A single zero byte is passed as the new value; the previous value written into
                // oldValue is not used.
                try
                {
                    // SIO_UDP_CONNRESET
                    byte[] newValue = { 0 };
                    byte[] oldValue = { 0 };
                    Socket.IOControl(unchecked((int)0x9800000C), newValue, oldValue);
                }
                catch (PlatformNotSupportedException)
                {
                    _Log.Info(".NET on this platform does not support Socket.IOControl. Will not make any further attempts to use this API.");
                    // Sets the static flag so every later UdpSocket skips this call; any other
                    // failure is ignored here, and the next socket tries again.
                    DisableSocketIOControl = true;
                }
                catch { }
            }

            // Tries sizes from the default down, halving with rounding up, and stops at the first
            // size the socket accepts or once the size drops below 2048; e.g. the default 1048576
            // tries 1048576, 524288, … 2048 (10 sizes), while a default of 3000 tries 3000 only,
            // because 1500 is below 2048.
            for (int i = Math.Max(2048, _DefaultReceiveBufferSize); i >= 2048; i = ((int)Math.Ceiling(i / 2f)))
            {
                if (SetReceiveBufferSize(i))
                {
                    break;
                }
            }
            // Logs the value read back from the socket, not the size that was requested.
            _Log.Verbose(String.Format("Socket receive buffer size is {0}.", Socket.GetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReceiveBuffer)));
            for (int i = Math.Max(2048, _DefaultSendBufferSize); i >= 2048; i = ((int)Math.Ceiling(i / 2f)))
            {
                if (SetSendBufferSize(i))
                {
                    break;
                }
            }
            _Log.Verbose(String.Format("Socket send buffer size is {0}.", Socket.GetSocketOption(SocketOptionLevel.Socket, SocketOptionName.SendBuffer)));

            // Raised last, so handlers receive a socket whose options and buffer sizes have
            // already been applied.
            RaiseSocketCreated();
        }

        /// <summary>
        /// Returns false instead of throwing when the socket is null or the option is rejected,
        /// which tells the constructor loop to try half the size.
        /// </summary>
        private bool SetReceiveBufferSize(int size)
        {
            try
            {
                Socket socket = Socket;
                if (socket != null)
                {
                    socket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReceiveBuffer, size);
                    return true;
                }
                else
                {
                    _Log.Debug(String.Format("Could not set socket receive buffer size to {0}.", size));
                    return false;
                }
            }
            catch
            {
                _Log.Debug(String.Format("Could not set socket receive buffer size to {0}.", size));
                return false;
            }
        }

        private bool SetSendBufferSize(int size)
        {
            try
            {
                Socket socket = Socket;
                if (socket != null)
                {
                    socket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.SendBuffer, size);
                    return true;
                }
                else
                {
                    _Log.Debug(String.Format("Could not set socket send buffer size to {0}.", size));
                    return false;
                }
            }
            catch
            {
                _Log.Debug(String.Format("Could not set socket send buffer size to {0}.", size));
                return false;
            }
        }

        /// <summary>
        /// Attempt to set DSCP bits for IPv4. Disabled automatically if the platform rejects it.
        /// </summary>
        public static bool AttemptIPv4Dscp { get; set; }
        /// <summary>
        /// Attempt to set DSCP bits for IPv6. This currently has no effect.
        /// </summary>
        public static bool AttemptIPv6Dscp { get; set; }
        /// <summary>
        /// Tunes a socket using platform-specific methods.
        /// </summary>
        /// <param name="socket"></param>
        private static void TuneSocket(Socket socket)
        {
            // as described in http://tools.ietf.org/html/rfc4594#section-3.4.1
            int ipTypeOfService = 46; //DSCP 101110, i.e. expedited forward per  http://tools.ietf.org/html/rfc3246

            if (socket.AddressFamily == AddressFamily.InterNetworkV6)
            {
                if (AttemptIPv6Dscp)
                {
                }
            }
            else
            {
                // Only IPv4 sockets get the type-of-service value set.
                if (AttemptIPv4Dscp)
                {
                    try
                    {
                        socket.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.TypeOfService, ipTypeOfService);
                    }
                    catch (SocketException ex)
                    {
                        // Clears the static flag so later sockets skip the attempt; this socket
                        // keeps its default marking, and Bind still returns true.
                        AttemptIPv4Dscp = false;
                        _Log.Debug("Could not enable DSCP for TCP/IPv4. Disabling for future sockets.", ex);
                    }
                }
            }
        }

        /// <summary>
        /// Bind to a local address and port.
        /// </summary>
        /// <param name="ipAddress">An IP address to bind to.</param>
        /// <param name="port">The port to bind to.</param>
        /// <param name="addressInUse">The address in use flag.</param>
        /// <returns>True if the socket is bound, false otherwise.</returns>
        [SuppressMessage("Microsoft.Design", "CA1030:UseEventsWhereAppropriate")]
        [SuppressMessage("Microsoft.Portability", "CA1901")]
        public override bool Bind(string ipAddress, int port, out bool addressInUse)
        {
            // Cleared first so it is false on every path except the matching SocketException
            // cases.
            addressInUse = false;

            string addressWithPort = IsIPv6(ipAddress) ? String.Format("[{0}]:{1}", ipAddress, port.ToString()) : String.Format("{0}:{1}", ipAddress, port.ToString());

            try
            {
                Socket socket = Socket;
                if (socket != null)
                {
                    // Set before Bind so no other socket can share this address and port.
                    socket.ExclusiveAddressUse = true;
                    socket.Bind(new IPEndPoint(IPAddress.Parse(ipAddress), port));
                    // DSCP tuning runs only after a successful bind.
                    TuneSocket(socket);
                    return true;
                }
                else
                {
                    _Log.Error(String.Format("Failed to bind UDP socket to address {0}. Socket not initialised.", addressWithPort));
                    return false;
                }
            }
            catch (SocketException sex)
            {
                // Address-in-use and access-denied errors go to the caller through addressInUse
                // without an error log, so the caller can try another port; any other socket error
                // is logged.
                addressInUse = ((sex.SocketErrorCode == SocketError.AddressAlreadyInUse) || (sex.SocketErrorCode == SocketError.AccessDenied));

                if (!addressInUse)
                {
                    _Log.Error(String.Format("Failed to bind UDP socket to address {0}. Socket error code: {1}.",
                        addressWithPort, sex.SocketErrorCode.ToString()), sex);
                }

                return false;
            }
        }

        /// <inheritdoc />
        public override Error Send(DataBuffer buffer, string ipAddress, int port)
        {
            try
            {
                bool ipv6 = IsIPv6(ipAddress);
                // A family mismatch returns IPProtocolMismatch without touching the socket.
                if (ipv6 != _IPv6)
                {
                    return new Error(ErrorCode.IPProtocolMismatch,
                        String.Format("Attempted to send data to IP {0} (IPv{1}) from socket bound to {2} (IPv{3}).",
                            ipAddress, _IPv6 ? "4" : "6", LocalIPAddress, _IPv6 ? "6" : "4"));
                }

                Socket socket = Socket;
                // Stays -1 when the socket is null or closed, which leads to a SocketSendError.
                int bytesSent = -1;

                if (socket != null && !IsClosed)
                {
                    IPEndPoint endpoint = new IPEndPoint(IPAddress.Parse(ipAddress), port);
                    bytesSent = socket.SendTo(buffer.Data, buffer.Index, buffer.Length, SocketFlags.None, endpoint);
                }
                // Success means a positive byte count and is returned as a null Error; a
                // zero-length buffer sends 0 bytes and is reported as SocketSendError.
                if (bytesSent > 0)
                {
                    return null;
                }
                else
                {
                    if (_IPv6)
                        return new Error(ErrorCode.SocketSendError, 
                            String.Format("Error occurred on socket [{0}]:{1}.", LocalIPAddress, LocalPort));
                    else
                         return new Error(ErrorCode.SocketSendError, 
                            String.Format("Error occurred on socket {0}:{1}.", LocalIPAddress, LocalPort));
                }
            }
            catch (Exception ex)
            {
                // Any exception, including a malformed ipAddress rejected by IsIPv6 or Parse, is
                // logged as a warning and wrapped in a SocketSendError rather than propagated.
                string debugMessage = String.Format("Failed to send on UDP socket to {0}:{1}. Message: {2}", ipAddress, port, ex.Message);
                _Log.Warn(debugMessage);
                return new Error(ErrorCode.SocketSendError, ex);
            }
        }

        /// <inheritdoc />
        [SuppressMessage("Microsoft.Design", "CA1031")]
        [SuppressMessage("Microsoft.Design", "CA1030:UseEventsWhereAppropriate")]
        public override void ReceiveAsync(Action3<DataBuffer, string, int> onSuccess, Action1<Exception> onFailure)
        {
            // Starts the attempt counter at 1 for the connection-reset retry limit.
            ReceiveAsync(onSuccess, onFailure, 1);
        }

        /// <summary>
        /// Shared endpoint passed by ref to BeginReceiveFrom and EndReceiveFrom; it is created once
        /// per socket, reset to the wildcard address and port 0 before each receive, and holds the
        /// sender after EndReceiveFrom.
        /// </summary>
        EndPoint _RemoteEndPoint;

        /// <summary>
        /// Posts a single receive, and the callback does not post another, so callers must call
        /// ReceiveAsync again for each datagram; if the socket is null or closed at the start,
        /// neither callback is invoked.
        /// </summary>
        [SuppressMessage("Microsoft.Design", "CA1031")]
        void ReceiveAsync(Action3<DataBuffer, string, int> onSuccess, Action1<Exception> onFailure, int count)
        {
            try
            {
                Socket socket = Socket;
                if (socket != null && !IsClosed)
                {
                    if (_RemoteEndPoint == null)
                    {
                        _RemoteEndPoint = (socket.AddressFamily == AddressFamily.InterNetwork) ? new IPEndPoint(IPAddress.Any, 0) : new IPEndPoint(IPAddress.IPv6Any, 0);
                    }
                    IPEndPoint remoteIPEndPoint = (IPEndPoint)_RemoteEndPoint;
                    if (socket.AddressFamily == AddressFamily.InterNetwork)
                    {
                        remoteIPEndPoint.Address = IPAddress.Any;
                    }
                    else
                    {
                        remoteIPEndPoint.Address = IPAddress.IPv6Any;
                    }
                    remoteIPEndPoint.Port = 0;

                    // A 2048-byte pooled buffer; it is freed in the callback's finally block after
                    // the success or failure handler returns.
                    DataBuffer receiveBuffer = DataBufferPool.Instance.Take(2048);
                    socket.BeginReceiveFrom(receiveBuffer.Data, receiveBuffer.Index, receiveBuffer.Length, SocketFlags.None, ref _RemoteEndPoint, (result) =>
                    {
                        try
                        {
                            // A receive that completes after Close reports a failure and skips
                            // EndReceiveFrom.
                            if (_IsClosed)
                            {
                                RaiseReceiveFailure(onFailure, new Exception("Could not receive. Socket is closed."));
                            }
                            else
                            {
                                int bytesRead = 0;
                                DataBuffer dataBuffer = null;
                                bool readComplete = false;

                                try
                                {
                                    bytesRead = socket.EndReceiveFrom(result, ref _RemoteEndPoint);
                                    // bytesRead sets the length of the subset passed to onSuccess.
                                    dataBuffer = receiveBuffer.Subset(0, bytesRead);
                                    readComplete = true;
                                }
                                catch (Exception ex)
                                {
                                    RaiseReceiveFailure(onFailure, new Exception(String.Format("Could not receive. {0}", ex.Message), ex));
                                }

                                // onSuccess is called outside the try around EndReceiveFrom, so an
                                // exception from the handler is not turned into a receive failure
                                // there.
                                if (readComplete)
                                {
                                    if (_RemoteEndPoint != null)
                                    {
                                        remoteIPEndPoint = (IPEndPoint)_RemoteEndPoint;
                                        RaiseReceiveSuccess(onSuccess, dataBuffer, remoteIPEndPoint.Address.ToString(), remoteIPEndPoint.Port);
                                    }
                                }
                            }
                        }
                        finally
                        {
                            receiveBuffer.Free();
                        }
                    }, null);
                }
            }
            catch (SocketException sex)
            {
                // http://stackoverflow.com/questions/6061481/c-sharp-udp-client-socketexception-connection-reset
                if (sex.SocketErrorCode == SocketError.ConnectionReset || sex.SocketErrorCode == SocketError.NetworkReset)
                {
                    // count starts at 1 and goes up by one per retry, so up to 10 retries follow
                    // the first attempt and the reset at count 11 goes to onFailure; only
                    // exceptions thrown while starting the receive reach this handler.
                    if (count > 10)
                    {
                        RaiseReceiveFailure(onFailure, sex);
                    }
                    else
                    {
                        ReceiveAsync(onSuccess, onFailure, count + 1);
                    }
                }
                else
                {
                    RaiseReceiveFailure(onFailure, sex);
                }
            }
            catch (Exception ex)
            {
                RaiseReceiveFailure(onFailure, ex);
            }
        }

        /// <inheritdoc />
        public override void Close()
        {
            // The check and the set happen under the lock, so only the first Close call goes on to
            // close the socket, and later calls return at once.
            lock (_IsClosedLock)
            {
                if (_IsClosed)
                {
                    return;
                }
                else
                {
                    _IsClosed = true;
                }
            }

            Socket socket = Socket;
            if (socket != null)
            {
                // Closed outside the lock; if a pending receive callback then runs, it sees
                // _IsClosed already set and reports a failure.
                socket.Close();
            }
        }
    }
}
