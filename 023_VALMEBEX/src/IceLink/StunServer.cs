/*
 * Runs a STUN server that binds listening sockets for UDP, TCP and TLS and answers binding
 * requests with the address it sees the client coming from. Start picks the addresses, either the
 * caller's or one per local IPv4/IPv6 address on ports 3478 and 5349, and creates the sockets
 * through optional factory delegates. It then starts an asynchronous receive loop for each UDP
 * socket and an accept loop for each stream socket; each loop re-arms itself while Started is
 * true. Incoming bytes pass through ProcessBuffer, which parses a STUN message, asks the
 * overridable Process for a reply and sends it back on the same socket. Accepted connections are
 * kept in a locked dictionary so that Stop can close them after closing the listeners.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Threading;
using VALMEBEX.IceLink.Stun;
using VALMEBEX.IceLink.Turn;

namespace VALMEBEX.IceLink{
	[ComVisible(true)]
	public class StunServer
    
		: global::VALMEBEX.IceLink.Dynamic
    
    {
        /// <summary>
        /// The server's log, shared with subclasses such as the TURN server.
        /// </summary>
        protected ILog Log { get { return _Log; } }
        private static ILog _Log = global::VALMEBEX.IceLink.Log.GetLogger(typeof(StunServer));

        /// <summary>
        /// These arrays stay null until Start fills them with the sockets that actually bound, so
        /// the Local*Addresses properties expect Start to have run.
        /// </summary>
        private DatagramSocket[] UdpSockets = null;
        private StreamSocket[] TcpSockets = null;
        private StreamSocket[] TlsSockets = null;
        /// <summary>
        /// Volatile because the receive and accept callbacks read it without the lock to decide
        /// whether to re-arm. Writes happen under _StartedLock, so the check-and-set in Start and
        /// Stop is atomic.
        /// </summary>
        private volatile bool Started = false;
        private object _StartedLock = new object();

        /// <summary>
        /// These are optional factories. If one is unset or returns null, CreateUdpSocket and
        /// CreateTcpSocket fall back to UdpSocket or TcpSocket.
        /// </summary>
        public Function1<DatagramSocketCreateArgs, DatagramSocket> CreateDatagramSocket { get; set; }
        public Function1<StreamSocketCreateArgs, StreamSocket> CreateStreamSocket { get; set; }

        /// <summary>
        /// The default is -1, and this value is passed to SendAsync for every TCP or TLS response.
        /// </summary>
        private int _StreamSendTimeout = -1;
        public int StreamSendTimeout
        {
            get { return _StreamSendTimeout; }
            set
            {
                // Values below -1 are ignored silently: setting -5 keeps the previous timeout.
                if (value >= -1)
                {
                    _StreamSendTimeout = value;
                }
            }
        }

        public ServerAddress LocalUdpAddress
        {
            get { return Utility.FirstOrDefault<ServerAddress>(LocalUdpAddresses); }
        }

        public ServerAddress[] LocalUdpAddresses
        {
            get
            {
                // The field is copied to a local once, so the length and the loop see the same
                // array even if Start replaces the field meanwhile.
                var sockets = UdpSockets;
                var addresses = new ServerAddress[sockets.Length];
                for (var i = 0; i < sockets.Length; i++)
                {
                    // Built from the bound sockets rather than from UdpAddresses, so addresses
                    // whose bind failed are absent.
                    addresses[i] = new ServerAddress(sockets[i].LocalIPAddress, sockets[i].LocalPort, sockets[i].PublicIPAddress);
                }
                return addresses;
            }
        }

        public ServerAddress LocalTcpAddress
        {
            get { return Utility.FirstOrDefault<ServerAddress>(LocalTcpAddresses); }
        }

        public ServerAddress[] LocalTcpAddresses
        {
            get
            {
                var sockets = TcpSockets;
                var addresses = new ServerAddress[sockets.Length];
                for (var i = 0; i < sockets.Length; i++)
                {
                    addresses[i] = new ServerAddress(sockets[i].LocalIPAddress, sockets[i].LocalPort, sockets[i].PublicIPAddress);
                }
                return addresses;
            }
        }

        /// <summary>
        /// These flags are read only by Start, so they must be set before it is called.
        /// </summary>
        public bool DisableUdp { get; set; }
        public bool DisableTcp { get; set; }
        public bool DisableTls { get; set; }
        /// <summary>
        /// These record what Start asked for, including addresses whose bind later failed. They are
        /// empty arrays for a disabled transport.
        /// </summary>
        public ServerAddress[] UdpAddresses { get; private set; }
        public ServerAddress[] TcpAddresses { get; private set; }
        public ServerAddress[] TlsAddresses { get; private set; }

		public bool Start()
		{
            // Null means each transport uses GetDefaultAddresses.
            return Start(null);
		}

        public bool Start(ServerAddress[] udpAddresses)
        {
            return Start(udpAddresses, null);
        }

        public bool Start(ServerAddress[] udpAddresses, ServerAddress[] tcpAddresses)
        {
            return Start(udpAddresses, tcpAddresses, null);
        }

        public virtual bool Start(ServerAddress[] udpAddresses, ServerAddress[] tcpAddresses, ServerAddress[] tlsAddresses)
        {
            // This check runs before taking the lock, so a failed start leaves Started false and a
            // later Start can still succeed.
            if (DisableUdp && DisableTcp && DisableTls)
            {
                throw new Exception("Cannot start server. UDP, TCP, and TLS are all disabled.");
            }

            // Only the first caller flips Started. A second Start without a Stop returns false and
            // creates no sockets.
            lock (_StartedLock)
            {
                if (Started)
                {
                    return false;
                }
                // Started is set before any socket exists. Start returns true even if
                // CreateServerSockets bound nothing, because that case is only logged.
                Started = true;
            }

            if (DisableUdp)
            {
                UdpAddresses = new ServerAddress[0];
            }
            else
            {
                // 3478 is the standard STUN port for UDP and TCP, and 5349 is the standard port
                // for STUN over TLS.
                UdpAddresses = udpAddresses ?? GetDefaultAddresses(3478);
            }

            if (DisableTcp)
            {
                TcpAddresses = new ServerAddress[0];
            }
            else
            {
                TcpAddresses = tcpAddresses ?? GetDefaultAddresses(3478);
            }

            if (DisableTls)
            {
                TlsAddresses = new ServerAddress[0];
            }
            else
            {
                TlsAddresses = tlsAddresses ?? GetDefaultAddresses(5349);
            }

            if (DisableUdp)
            {
                Log.Info("UDP is disabled.");
                UdpSockets = new DatagramSocket[0];
            }
            else
            {
                UdpSockets = CreateServerSockets<DatagramSocket>(true, UdpAddresses, false, CreateUdpSocket).ToArray();
            }

            if (DisableTcp)
            {
                Log.Info("TCP is disabled.");
                TcpSockets = new StreamSocket[0];
            }
            else
            {
                TcpSockets = CreateServerSockets<StreamSocket>(false, TcpAddresses, false, CreateTcpSocket).ToArray();
            }

            if (DisableTls)
            {
                Log.Info("TLS is disabled.");
                TlsSockets = new StreamSocket[0];
            }
            else
            {
                // TLS listeners use the same creator as TCP. Passing secure=true makes
                // CreateTcpSocket build a secure stream socket.
                TlsSockets = CreateServerSockets<StreamSocket>(false, TlsAddresses, true, CreateTcpSocket).ToArray();
            }

            // The loops start only after every transport's sockets are created. Each socket begins
            // receiving or accepting before its address is logged.
            foreach (var udp in UdpSockets)
            {
                DoUdpReceive(udp);
                LogSocket(true, false, new ServerAddress(udp.LocalIPAddress, udp.LocalPort, udp.PublicIPAddress));
            }

            foreach (var tcp in TcpSockets)
            {
                DoTcpAccept(tcp);
                LogSocket(false, false, new ServerAddress(tcp.LocalIPAddress, tcp.LocalPort, tcp.PublicIPAddress));
            }

            foreach (var tls in TlsSockets)
            {
                DoTcpAccept(tls);
                LogSocket(false, true, new ServerAddress(tls.LocalIPAddress, tls.LocalPort, tls.PublicIPAddress));
            }

			return true;
		}

        /// <summary>
        /// Used in startup log lines. Subclasses override it to name themselves.
        /// </summary>
        protected virtual string Label
        {
            get { return "STUN"; }
        }

        protected string GetPrefix(bool udp, bool secure)
        {
            var prefix = string.Empty;
            // UDP takes precedence, so (udp: true, secure: true) still yields "[UDP] ".
            if (udp)
            {
                prefix = "[UDP] ";
            }
            else if (secure)
            {
                prefix = "[TLS] ";
            }
            else
            {
                prefix = "[TCP] ";
            }
            return prefix;
        }

        private void LogSocket(bool udp, bool secure, ServerAddress address)
        {
            var prefix = GetPrefix(udp, secure);
            if (Log.IsInfoEnabled)
            {
                // A private bind address with no public mapping gets a warning. With a public
                // address it is logged as needing a 1:1 NAT. A non-private address is logged
                // plainly.
                if (TransportAddress.IsPrivate(address.IPAddress))
                {
                    if (string.IsNullOrEmpty(address.PublicIPAddress))
                    {
                        Log.Warn(string.Format("{0}{1} server listening on {2}.\nThis is a private IP address and no public IP address was specified. Server may not behave as expected.", prefix, Label, address.ToString()));
                    }
                    else
                    {
                        Log.Info(string.Format("{0}{1} server listening on {2}.\nPublic IP address is mapped to {3}. A 1:1 NAT is required.", prefix, Label, address.ToString(), address.PublicIPAddress));
                    }
                }
                else
                {
                    Log.Info(string.Format("{0}{1} server listening on {2}.", prefix, Label, address.ToString()));
                }
            }
        }

        private ServerAddress[] GetDefaultAddresses(int port)
        {
            var addresses = new List<ServerAddress>();
            // Every address gets the same port. If LocalNetwork returns nothing, the result is
            // empty and CreateServerSockets logs that there are no addresses.
            foreach (var ipAddress in LocalNetwork.GetIPAddresses(new[] { AddressType.IPv4, AddressType.IPv6 }, true))
            {
                addresses.Add(new ServerAddress(ipAddress, port));
            }
            return addresses.ToArray();
        }

        /// <summary>
        /// Binds one socket per address through createSocket. A failure on one address is logged
        /// and skipped, so the result may be partial or empty; it never throws.
        /// </summary>
        private List<T> CreateServerSockets<T>(bool udp, ServerAddress[] addresses, bool secure, Function2<ServerAddress, bool, T> createSocket)
        {
            var prefix = GetPrefix(udp, secure);
            var sockets = new List<T>();
            if (addresses.Length == 0)
            {
                Log.Debug(string.Format("{0}No server addresses.", prefix));
                return sockets;
            }

            foreach (var address in addresses)
            {
                try
                {
                    sockets.Add(createSocket(address, secure));
                }
                catch (Exception ex)
                {
                    Log.Error(string.Format("{0}Could not create socket on {1}.", prefix, address.ToString()), ex);
                }
            }

            if (sockets.Count == 0)
            {
                // Even when every address failed, this logs at fatal level but still returns the
                // empty list rather than throwing.
                Log.Fatal(string.Format("{0}Could not create any sockets.", prefix));
                return sockets;
            }

            return sockets;
        }

        private DatagramSocket CreateUdpSocket(ServerAddress address, bool secure)
        {
            var interrupted = false;
            // The socket family follows the bind address, so an IPv6 ServerAddress yields an IPv6
            // socket.
            var ipv6 = (LocalNetwork.GetAddressType(address.IPAddress) == AddressType.IPv6);
            DatagramSocket udpSocket = null;
            if (CreateDatagramSocket != null)
            {
                udpSocket = CreateDatagramSocket(new DatagramSocketCreateArgs(ipv6));
            }
            if (udpSocket == null)
            {
                udpSocket = new UdpSocket(ipv6);
            }
            // The public IP is copied onto the socket before binding so that later logging and
            // replies can report it.
            udpSocket.PublicIPAddress = address.PublicIPAddress;
            // On a failed bind, the socket is closed, with any close error ignored, and an
            // exception is thrown. CreateServerSockets catches it. The interrupted out-flag
            // selects the "in use" message.
            if (!udpSocket.Bind(address.IPAddress, address.Port, out interrupted))
            {
                try { udpSocket.Close(); }
                catch { }
                if (interrupted) { throw new Exception("UDP socket address is in use."); }
                else { throw new Exception("UDP socket bind failed."); }
            }
            return udpSocket;
        }

        private StreamSocket CreateTcpSocket(ServerAddress address, bool secure)
        {
            var interrupted = false;
            var accepted = true;
            var ipv6 = (LocalNetwork.GetAddressType(address.IPAddress) == AddressType.IPv6);
            StreamSocket tcpSocket = null;
            if (CreateStreamSocket != null)
            {
                // The same accepted, ipv6 and secure values go to the factory and to the fallback
                // TcpSocket, so both paths build comparable sockets.
                tcpSocket = CreateStreamSocket(new StreamSocketCreateArgs(accepted, ipv6, secure));
            }
            if (tcpSocket == null)
            {
                tcpSocket = new TcpSocket(accepted, ipv6, secure);
            }
            tcpSocket.PublicIPAddress = address.PublicIPAddress;
            if (!tcpSocket.Bind(address.IPAddress, address.Port, out interrupted))
            {
                try { tcpSocket.Close(); }
                catch { }
                if (interrupted) { throw new Exception("TCP socket address is in use."); }
                else { throw new Exception("TCP socket bind failed."); }
            }
            return tcpSocket;
        }

        public virtual bool Stop()
        {
            // Started is cleared under the lock before any socket closes, so completion or failure
            // callbacks raised by Close see false and do not re-arm their loops.
            lock (_StartedLock)
            {
                if (!Started)
                {
                    return false;
                }
                Started = false;
            }

            foreach (var udp in UdpSockets)
            {
                udp.Close();
            }

            foreach (var tcp in TcpSockets)
            {
                tcp.Close();
            }

            foreach (var tls in TlsSockets)
            {
                tls.Close();
            }

            // Accepted connections are closed last, after the listeners, so no new connection is
            // added once removal starts.
            RemoveTcpConnections();

            return true;
		}

        private void DoUdpReceive(DatagramSocket udpSocket)
        {
            // A closed socket is not re-armed, which is how the receive loop ends after Stop or
            // after UdpReceive closes it.
            if (udpSocket == null || !udpSocket.IsClosed)
            {
                UdpReceive(udpSocket);
            }
        }

        /// <summary>
        /// Keeps one outstanding ReceiveAsync per socket. Both the data callback and the failure
        /// callback schedule the next receive while Started is true. A synchronous exception closes
        /// the socket and ends the loop.
        /// </summary>
        private void UdpReceive(DatagramSocket socket)
        {
            try
            {
                socket.ReceiveAsync(
                    delegate(DataBuffer data, string remoteIPAddress, int remotePort)
                    {
                        // Each datagram is handled on its own: errors are swallowed so that one
                        // bad packet cannot stop the loop. readLength is ignored because nothing
                        // from a datagram is carried over.
                        try { var readLength = 0; ProcessBuffer(data, socket, null, new ServerAddress(socket.LocalIPAddress, socket.LocalPort, socket.PublicIPAddress), new TransportAddress(remoteIPAddress, remotePort), out readLength); }
                        catch { }
                        if (Started)
                        {
                            DoUdpReceive(socket);
                        }
                    },
                    delegate(Exception exception)
                    {
                        if (Started)
                        {
                            DoUdpReceive(socket);
                        }
                    }
                );
            }
            catch (Exception ex)
            {
                if (Log.IsDebugEnabled)
                {
                    Log.Debug(string.Format("Could not receive on server UDP socket. {0}", ex.Message));
                }
                socket.Close();
            }
        }

        private void DoTcpAccept(StreamSocket tcpSocket)
        {
            if (!tcpSocket.IsClosed)
            {
                TcpAccept(tcpSocket);
            }
        }

        /// <summary>
        /// AcceptAsync takes three callbacks. The parameterless one and the Exception one re-arm
        /// the accept while Started is true; the failure path re-arms through
        /// ManagedThread.Dispatch rather than directly. The third receives each accepted socket.
        /// </summary>
        private void TcpAccept(StreamSocket tcpSocket)
        {
            try
            {
                tcpSocket.AcceptAsync(
                    delegate()
                    {
                        if (Started)
                        {
                            DoTcpAccept(tcpSocket);
                        }
                    },
                    delegate(Exception exception)
                    {
                        if (Started)
                        {
                            ManagedThread.Dispatch(delegate() { DoTcpAccept(tcpSocket); });
                        }
                    },
                    delegate(StreamSocket acceptedSocket)
                    {
                        // Accepted sockets inherit the listener's public IP address.
                        acceptedSocket.PublicIPAddress = tcpSocket.PublicIPAddress;
                        try
                        {
                            var connection = new TcpConnection(acceptedSocket, ProcessTcpConnectionReceive);
                            // The connection is registered before OnClose is hooked and before it
                            // starts listening, so any close that follows finds an entry to
                            // remove. A duplicate Id makes Dictionary.Add throw, which is logged
                            // below.
                            AddTcpConnection(connection);
                            connection.OnClose = RemoveTcpConnection;
                            connection.StartListening();
                        }
                        catch (Exception ex)
                        {
                            Log.Error("Could not accept TCP socket.", ex);
                        }
                    }
                );
            }
            catch (Exception ex)
            {
                if (Log.IsDebugEnabled)
                {
                    Log.Debug(string.Format("Could not accept on server TCP socket. {0}", ex.Message));
                }
                try { tcpSocket.Close(); }
                catch { }
            }
        }

        /// <summary>
        /// A stream can carry several messages or a partial one per read. Each pass parses from the
        /// start of the unread bytes, discards what was consumed, and stops when parsing fails.
        /// Example: 28 buffered bytes holding a 20-byte binding request plus 8 bytes of the next
        /// message; the first pass discards 20, the second fails and leaves 8 for the next receive.
        /// </summary>
        private void ProcessTcpConnectionReceive(TcpConnection connection, CircularDataBuffer receiveBuffer)
        {
            do
            {
                var readLength = 0;
                // Passing a null UDP socket tells ProcessBuffer and Process to reply on this
                // connection's stream socket.
                if (!ProcessBuffer(DataBuffer.Wrap(receiveBuffer.ToArray()), null, connection.Socket, connection.ServerAddress, connection.ClientAddress, out readLength))
                {
                    break;
                }
                receiveBuffer.Discard(readLength);
            }
            while (receiveBuffer.Length != 0);
        }

        /// <summary>
        /// Reads one STUN message at offset 0. If none parses (not STUN, or incomplete), it returns
        /// false with readLength 0. Otherwise it returns true with the consumed length, whether or
        /// not a reply was produced. Subclasses override this to accept other framing.
        /// </summary>
        protected virtual bool ProcessBuffer(DataBuffer buffer, DatagramSocket udpServerSocket, StreamSocket tcpServerSocket, ServerAddress localAddress, TransportAddress remoteAddress, out int readLength)
        {
            var stunReadLength = 0;
            var stunRequest = global::VALMEBEX.IceLink.Stun.Message.ReadFrom(buffer, 0, out stunReadLength);
            if (stunRequest != null)
            {
                readLength = stunReadLength;

                var response = Process(stunRequest, udpServerSocket, tcpServerSocket, localAddress, remoteAddress);
                if (response != null)
                {
                    // The reply is serialized into a pooled buffer of exactly its length. UDP
                    // replies go to the sender's address, and stream replies go out on the
                    // connection with StreamSendTimeout. The buffer is returned to the pool after
                    // the send call.
                    var buffer2 = DataBufferPool.Instance.Take(response.GetLength());
                    response.WriteTo(buffer2, 0);
                    if (udpServerSocket != null)
                    {
                        udpServerSocket.Send(buffer2, remoteAddress.IPAddress, remoteAddress.Port);
                    }
                    else
                    {
                        tcpServerSocket.SendAsync(buffer2, _StreamSendTimeout, null, null);
                    }
                    buffer2.Free();
                }

                return true;
            }

            readLength = 0;
            return false;
        }

        /// <summary>
        /// UDP versus stream is inferred from which socket is null. Only BindingRequest is answered
        /// here; any other message yields null and gets no reply unless a subclass overrides this.
        /// </summary>
        protected virtual global::VALMEBEX.IceLink.Stun.Message Process(global::VALMEBEX.IceLink.Stun.Message request, DatagramSocket udpServerSocket, StreamSocket tcpServerSocket, ServerAddress localAddress, TransportAddress remoteAddress)
        {
            var udp = (tcpServerSocket == null);
            var secure = (!udp && tcpServerSocket.Secure);
            var prefix = GetPrefix(udp, secure);
            var postfix = string.Empty;

            global::VALMEBEX.IceLink.Stun.Message response = null;
            try
            {
                if (request is BindingRequest)
                {
                    if (Log.IsDebugEnabled)
                    {
                        Log.Debug(string.Format("{0}Processing UDP binding request from {1}{2}.", prefix, remoteAddress.ToString(), postfix));
                    }
                    response = ProcessBindingRequest((BindingRequest)request, remoteAddress);
                    if (Log.IsDebugEnabled)
                    {
                        Log.Debug(string.Format("{0}Processed UDP binding request from {1}{2}.", prefix, remoteAddress.ToString(), postfix));
                    }
                }
            }
            catch (Exception ex)
            {
                // Any exception becomes an error response, except for indications, which never
                // receive a response.
                if (request.MessageType != global::VALMEBEX.IceLink.Stun.MessageType.Indication)
                {
                    response = CreateErrorResponse(request, remoteAddress, ex.Message);
                }
            }

            return response;
        }

        /// <summary>
        /// Wraps the text in a ServerError so that it follows the same path as coded errors.
        /// </summary>
        protected virtual global::VALMEBEX.IceLink.Stun.Message CreateErrorResponse(global::VALMEBEX.IceLink.Stun.Message request, TransportAddress remoteAddress, string errorMessage)
        {
            var ex = new global::VALMEBEX.IceLink.Stun.ServerError(errorMessage);
            return CreateExceptionResponse(request, remoteAddress, ex);
        }

        protected virtual global::VALMEBEX.IceLink.Stun.Message CreateExceptionResponse(global::VALMEBEX.IceLink.Stun.Message request, TransportAddress remoteAddress, global::VALMEBEX.IceLink.Stun.Error error)
        {
            // The reply copies the request's method and transaction id so the client can match it
            // to its request.
            var response = global::VALMEBEX.IceLink.Stun.Message.CreateMessage(request.Method, global::VALMEBEX.IceLink.Stun.MessageType.ErrorResponse, request.TransactionId);

            var errorCode = error.StunCode;
            // A StunCode of 0 means the error carries no STUN code. It is logged as an unexpected
            // exception and sent as 500.
            if (errorCode == 0)
            {
                if (Log.IsErrorEnabled)
                {
                    Log.Error(string.Format("An exception occurred while processing request from {0}: {1}", remoteAddress.ToString(), error.Message));
                }
                errorCode = 500;
            }

            response.SetErrorCode(new ErrorCodeAttribute(errorCode, GetReason(errorCode)));

            return response;
        }

        /// <summary>
        /// Maps STUN and TURN error codes to reason phrases. Codes not listed return null, which
        /// becomes the error attribute's reason.
        /// </summary>
        private string GetReason(int errorCode)
        {
            switch (errorCode)
            {
                case 404: return "Not Found";
                case 300: return "Try Alternate";
                case 400: return "Bad Request";
                case 401: return "Unauthorized";
                case 420: return "Unknown Attribute";
                case 438: return "Stale Nonce";
                case 500: return "Server Error";
                case 487: return "Role Conflict";

                case 403: return "Forbidden";
                case 437: return "Allocation Mismatch";
                case 441: return "Wrong Credentials";
                case 442: return "Unsupported Transport Protocol";
                case 446: return "Connection Already Exists";
                case 447: return "Connection Timeout or Failure";
                case 486: return "Allocation Quote Reached";
                case 508: return "Insufficient Capacity";

                default: return null;
            }
        }

        /// <summary>
        /// The client's observed address is written twice: as XOR-MAPPED-ADDRESS, encoded with the
        /// transaction id, and as plain MAPPED-ADDRESS.
        /// </summary>
        private BindingResponse ProcessBindingRequest(BindingRequest request, TransportAddress remoteAddress)
        {
            var response = new BindingResponse(request.TransactionId, true);
            response.SetXorMappedAddress(new XorMappedAddressAttribute(remoteAddress.IPAddress, remoteAddress.Port, request.TransactionId));
            response.SetMappedAddress(new MappedAddressAttribute(remoteAddress.IPAddress, remoteAddress.Port));
            return response;
        }

        /// <summary>
        /// Keyed by connection Id and guarded by TcpConnectionsLock. Entries are added on accept
        /// and removed on close or Stop.
        /// </summary>
        private Dictionary<string, TcpConnection> TcpConnections = new Dictionary<string, TcpConnection>();
        private object TcpConnectionsLock = new object();

        /// <summary>
        /// The keys are copied first because RemoveTcpConnection removes entries, and changing a
        /// Dictionary while enumerating its Keys throws. The nested lock inside is re-entrant on
        /// the same thread.
        /// </summary>
        private void RemoveTcpConnections()
        {
            lock (TcpConnectionsLock)
            {
                var ids = new List<string>();
                foreach (var id in TcpConnections.Keys)
                {
                    ids.Add(id);
                }
                foreach (var id in ids)
                {
                    RemoveTcpConnection(TcpConnections[id]);
                }
            }
        }

        private void AddTcpConnection(TcpConnection connection)
        {
            lock (TcpConnectionsLock)
            {
                TcpConnections.Add(connection.Id, connection);
            }
        }

        /// <summary>
        /// This is also installed as each connection's OnClose handler. Removing an Id that is
        /// already gone is a no-op, so a second call for the same connection only re-checks
        /// IsClosed. Errors from Close are swallowed so removal always completes.
        /// </summary>
        internal void RemoveTcpConnection(TcpConnection connection)
        {
            lock (TcpConnectionsLock)
            {
                TcpConnections.Remove(connection.Id);
                try
                {
                    if (!connection.IsClosed)
                    {
                        connection.Close();
                    }
                }
                catch (Exception) { }
            }
        }
    }
}
