using System;
using System.Net.Sockets;
using System.Net;
using System.IO;
using System.Net.Security;
using System.Security.Authentication;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// A .NET TCP socket.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class TcpSocket : StreamSocket
    {
        #region Fields

        private object _IsClosedLock = new object();
        private bool _Server;
        private bool _Secure;
        private bool _IPv6;
        private int _LocalPort;
        private int _RemotePort;
        private string _LocalIPAddress;
        private string _RemoteIPAddress;
        private string _RemoteHostname;
        private bool _IsClosed;
        private bool _Listening;
        private static ILog _log = Log.GetLogger(typeof(TcpSocket));
        private int _ListenBacklog = 100;

        #endregion

        #region Properties

        /// <summary>
        /// Gets the underlying socket.
        /// </summary>
        public Socket Socket { get; private set; }

        /// <summary>
        /// Gets the underlying Network/SSL stream.
        /// </summary>
        public System.IO.Stream Stream { get; private set; }

        /// <summary>
        /// Gets whether this is a server socket.
        /// </summary>
        public override bool Server { get { return _Server; } }

        /// <summary>
        /// Gets whether this is a secured socket.
        /// </summary>
        public override bool Secure { get { return _Secure; } }

        private static bool IsIPv6(string ipAddress)
        {
            return System.Net.IPAddress.Parse(ipAddress).AddressFamily == AddressFamily.InterNetworkV6;
        }

        /// <summary>
        /// Gets whether this is an IPv6 socket.
        /// </summary>
        public override bool IPv6 { get { return _IPv6; } }
        
        /// <summary>
        /// gets the local port.
        /// </summary>
        public override int LocalPort
        {
            get
            {
                try
                {
                    var socket = Socket;
                    if (socket != null && !_IsClosed)
                    {
                        // The port is cached so the last known value still reads after Close or if
                        // the lookup throws.
                        _LocalPort = ((IPEndPoint)socket.LocalEndPoint).Port;
                    }
                }
                catch { }

                return _LocalPort;
            }
        }

        /// <summary>
        /// gets the local IP address.
        /// </summary>
        public override string LocalIPAddress
        {
            get
            {
                try
                {
                    var socket = Socket;
                    if (socket != null && !_IsClosed)
                    {
                        _LocalIPAddress = ((IPEndPoint)socket.LocalEndPoint).Address.ToString();
                    }
                }
                catch { }

                return _LocalIPAddress;
            }
        }

        /// <summary>
        /// gets the remote port.
        /// </summary>
        public override int RemotePort { get { return _RemotePort; } }

        /// <summary>
        /// gets the remote IP address.
        /// </summary>
        public override string RemoteIPAddress { get { return _RemoteIPAddress; } }

        /// <summary>
        /// gets the remote hostname.
        /// </summary>
        public override string RemoteHostname { get { return _RemoteHostname; } }

        /// <summary>
        /// Gets if the socket is closed.
        /// </summary>
        public override bool IsClosed { get { lock (_IsClosedLock) { return _IsClosed; } } }

        #endregion

        #region Constructors

        /// <summary>
        /// Constructs an instance of <c>TcpSocket</c>.
        /// </summary>
        /// <param name="server"><c>true</c> to implement server behavior.</param>
        /// <param name="ipv6"><c>true</c> to use IPv6 sockets.</param>
        /// <param name="secure">If <c>true</c>, then the transport protocol will be secured using SSL/TLS.</param>
        public TcpSocket(bool server, bool ipv6, bool secure)
            : base()
        {
            _Server = server;
            _IPv6 = ipv6;
            _Secure = secure;

            Socket = new Socket(IPv6 ? AddressFamily.InterNetworkV6 : AddressFamily.InterNetwork, SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp);

            RaiseSocketCreated();
        }

        /// <summary>
        /// Constructs an instance of <c>TcpSocket</c> around an existing socket.
        /// </summary>
        /// <param name="socket">The underlying socket.</param>
        /// <param name="server"><c>true</c> to implement server behavior.</param>
        /// <param name="secure">If <c>true</c>, then the transport protocol will be secured using SSL/TLS.</param>
        public TcpSocket(Socket socket, bool server, bool secure)
            : base()
        {
            _Server = server;
            _IPv6 = socket.AddressFamily == AddressFamily.InterNetworkV6;
            _Secure = secure;
            Socket = socket;
            if (_IPv6)
            {
                _LocalIPAddress = "::";
                _RemoteIPAddress = "::";
            }
            else
            {
                _LocalIPAddress = "0.0.0.0";
                _RemoteIPAddress = "0.0.0.0";
            }
            _LocalPort = 0;
            _RemotePort = 0;
            try
            {
                if (socket != null)
                {
                    // RemoteEndPoint throws for an unconnected socket; the wildcard defaults set
                    // above then remain.
                    _RemoteIPAddress = ((IPEndPoint)socket.RemoteEndPoint).Address.ToString();
                    _RemotePort = ((IPEndPoint)socket.RemoteEndPoint).Port;
                }
            }
            catch { }

            RaiseSocketCreated();
        }

        #endregion

        #region Events

        /// <summary>
        /// Raised when a new socket is created.
        /// </summary>
        public static event Action1<TcpSocket> OnSocketCreated = null;

        private void RaiseSocketCreated()
        {
            var onSocketCreated = OnSocketCreated;
            if (onSocketCreated != null)
            {
                onSocketCreated(this);
            }
        }

        #endregion

        #region Static Methods

        /// <summary>
        /// Gets or sets whether an attempt is made to enable no-delay (Nagle's algorithm) on supported platforms.
        /// </summary>
        public static bool AttemptNoDelay { get; set; }

        /// <summary>
        /// Gets or sets whether an attempt is made to enable IPv4 DSCP on supported platforms.
        /// </summary>
        public static bool AttemptIPv4Dscp { get; set; }

        /// <summary>
        /// Gets or sets whether an attempt is made to enable IPv6 DSCP on supported platforms.
        /// </summary>
        public static bool AttemptIPv6Dscp { get; set; }

        #endregion

        #region Accept

        private static void TuneSocket(Socket socket)
        {
            // Disable Nagle.

            if (AttemptNoDelay)
            {
                try
                {
                    socket.NoDelay = true;
                }
                catch (SocketException ex)
                {
                    // A failure clears the static flag, so no later socket tries this option
                    // again.
                    AttemptNoDelay = false;
                    _log.Debug("Could not enable no-delay for TCP. Disabling for future sockets.", ex);
                }
            }

            // Enable DSCP fast-lane.

            int qos = 46; // expedited forwarding

            if (socket.AddressFamily == AddressFamily.InterNetworkV6)
            {
                // DSCP is not applied to TCP/IPv6 sockets.
            }
            else
            {
                if (AttemptIPv4Dscp)
                {
                    try
                    {
                        // 46 is passed as the raw TypeOfService value.
                        socket.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.TypeOfService, qos);
                    }
                    catch (SocketException ex)
                    {
                        AttemptIPv4Dscp = false;
                        _log.Debug("Could not enable DSCP for TCP/IPv4. Disabling for future sockets.", ex);
                    }
                }
            }
        }

        /// <summary>
        /// Binds the underlying socket to a port on the local machine.
        /// </summary>
        /// <param name="ipAddress">The IP address to which to bind.</param>
        /// <param name="port">The port to which to bind.</param>
        /// <param name="addressInUse">An <c>out</c> value indicating whether the specified address/port was already in use.</param>
        /// <returns><c>true</c> if the operation succeeded, otherwise <c>false</c>.</returns>
        public override bool Bind(string ipAddress, int port, out bool addressInUse)
        {
            addressInUse = false;

            string address = IsIPv6(ipAddress) ?
                string.Format("[{0}]:{1}", ipAddress, port.ToString()) : string.Format("{0}:{1}", ipAddress, port.ToString()); 

            try
            {
                var socket = Socket;
                if (socket != null)
                {
                    // This must be set before Bind or it has no effect.
                    socket.ExclusiveAddressUse = true; // do not allow multiple processes to bind the address and port
                    socket.Bind(new IPEndPoint(System.Net.IPAddress.Parse(ipAddress), port));
                    TuneSocket(socket);
                    return true;
                }
                else
                {
                    _log.Error(string.Format("Failed to bind TCP socket to address {0}. Socket not initialised.", address));
                    return false;
                }
            }
            catch (SocketException ex)
            {
                // AccessDenied is treated like address-in-use, and neither is logged, so callers
                // can try another port quietly.
                addressInUse = ex.SocketErrorCode == SocketError.AddressAlreadyInUse || ex.SocketErrorCode == SocketError.AccessDenied;
                if (!addressInUse)
                {
                    _log.Error(string.Format("Failed to bind TCP socket to address {0}. Socket error code: {1}.", address, ex.SocketErrorCode.ToString()), ex);
                }
                return false;
            }
        }

        /// <summary>
        /// Gets or sets the listen backlog on supported platforms.
        /// </summary>
        public int ListenBacklog
        {
            get { return _ListenBacklog; }
            set { _ListenBacklog = value; }
        }

        /// <summary>
        /// Asynchronously accepts a new transport channel on a server socket.
        /// </summary>
        /// <param name="onSuccess">Action to execute when socket accept succeeds.</param>
        /// <param name="onFailure">Action to execute when socket acceps fails.</param>
        /// <param name="onSocket">Action to execute with the accepted socket is received.</param>
        public override void AcceptAsync(Action0 onSuccess, Action1<Exception> onFailure, Action1<StreamSocket> onSocket)
        {
            // sanity check
            if (!Server)
            {
                RaiseAcceptFailure(onFailure, new Exception("TCP client sockets cannot accept."));
                return;
            }

            var socket = Socket;
            if (socket != null)
            {
                // Listen is called once, on the first accept, using the current ListenBacklog.
                // Later changes to the backlog have no effect on this socket.
                if (!_Listening)
                {
                    socket.Listen(ListenBacklog);
                    _Listening = true;
                }

                if (socket != null)
                {
                    // Each call accepts only one connection; callers must call AcceptAsync again
                    // to take the next one.
                    socket.BeginAccept((result) =>
                    {
                        try
                        {
                            var accepted = socket.EndAccept(result);
                            // Success is raised as soon as EndAccept returns, before the new
                            // TcpSocket is built. A later setup or TLS failure is logged and closes
                            // the accepted socket; it never reaches onFailure.
                            RaiseAcceptSuccess(onSuccess);
                            TuneSocket(accepted);

                            try
                            {
                                var tcpSocket = new TcpSocket(accepted, Server, Secure);
                                // Accepted sockets get a fixed 15000 ms timeout for the server TLS
                                // handshake.
                                tcpSocket.SetStream(15000);
                                RaiseAcceptSocket(onSocket, tcpSocket);
                            }
                            catch (Exception ex)
                            {
                                _log.Debug("Could not accept TCP socket.", ex);
                                accepted.Close();
                            }
                        }
                        catch (Exception ex)
                        {
                            RaiseAcceptFailure(onFailure, new Exception(string.Format("Socket accept failed. {0}", ex.Message), ex));
                        }
                    }, null);
                }
            }
        }

        #endregion

        #region Connect

        /// <summary>
        /// Gets or sets whether proxy detection is disabled.
        /// </summary>
        public static bool DisableProxy { get; set; }

        /// <summary>
        /// Gets or sets the manual proxy hostname.
        /// </summary>
        public static string ManualProxyHostname { get; set; }

        /// <summary>
        /// Gets or sets the manual proxy port.
        /// </summary>
        public static int ManualProxyPort { get; set; }

        /// <summary>
        /// Gets or sets the manual proxy username.
        /// </summary>
        public static string ProxyUsername { get; set; }

        /// <summary>
        /// Gets or sets the manual proxy password.
        /// </summary>
        public static string ProxyPassword { get; set; }

        /// <summary>
        /// Gets the IP address of a detected proxy server, or <c>null</c> if none was detected.
        /// </summary>
        public string ProxyIPAddress { get; private set; }

        /// <summary>
        /// Gets the port of a detected proxy server, or <c>null</c> if none was detected.
        /// </summary>
        public int ProxyPort { get; private set; }

        /// <summary>
        /// Asynchronously connects a client socket to a hostname/IP address and port.
        /// </summary>
        /// <param name="hostname">The hostname to which to connect.</param>
        /// <param name="ipAddress">The IP address to which to connect.</param>
        /// <param name="port">The port to which to connect.</param>
        /// <param name="timeout">The timeout, in milliseconds, of the connection.</param>
        /// <param name="onSuccess">Action to execute when socket connect succeeds.</param>
        /// <param name="onFailure">Action to execute when socket connect fails.</param>
        public override void ConnectAsync(string hostname, string ipAddress, int port, int timeout, Action0 onSuccess, Action2<Exception, bool> onFailure)
        {
            // sanity check
            if (Server)
            {
                RaiseConnectFailure(onFailure, new Exception("TCP server sockets cannot connect."), false);
                return;
            }

            var socket = Socket;
            if (socket != null)
            {
                TimeoutTimer timer = null;

                if (timeout > 0)
                {
                    timer = new TimeoutTimer((state) =>
                    {
                        RaiseConnectFailure(onFailure, new Exception("Socket connect timed out."), true);
                    }, null);
                    timer.Start(timeout);
                }

                try
                {
                    _RemoteHostname = hostname;
                    _RemoteIPAddress = ipAddress;
                    _RemotePort = port;

                    ProxyIPAddress = null;
                    ProxyPort = 0;
                    if (!DisableProxy)
                    {
                        var manualProxyHostname = ManualProxyHostname;
                        var manualProxyPort = ManualProxyPort;
                        if (manualProxyHostname != null && manualProxyPort != 0)
                        {
                            // Dns.Resolve is waited on synchronously here, so resolving the proxy
                            // blocks the caller of ConnectAsync.
                            var manualProxyIPAddresses = Dns.Resolve(manualProxyHostname).WaitForResult();
                            if (manualProxyIPAddresses.Length > 0)
                            {
                                ProxyIPAddress = manualProxyIPAddresses[0];
                                ProxyPort = manualProxyPort;
                            }
                        }
                        else if (!string.IsNullOrEmpty(hostname))
                        {
                            try
                            {
                                Uri hostURI = new Uri("http://" + hostname);
                                if (!System.Net.WebRequest.DefaultWebProxy.IsBypassed(hostURI))
                                {
                                    var proxyURI = System.Net.WebRequest.DefaultWebProxy.GetProxy(hostURI);
                                    if (proxyURI != null)
                                    {
                                        var proxyIPAddresses = Dns.Resolve(proxyURI.DnsSafeHost).WaitForResult();
                                        if (proxyIPAddresses.Length > 0)
                                        {
                                            foreach (var proxyIPAddress in proxyIPAddresses)
                                            {
                                                // Credentials come from the first resolved proxy
                                                // address that has any. They are written to the
                                                // static ProxyUsername and ProxyPassword, which
                                                // affects all later sockets.
                                                var proxyCredentials = VALMEBEX.IceLink.Proxy.GetCredentials(proxyIPAddress);
                                                if (proxyCredentials != null)
                                                {
                                                    ProxyUsername = proxyCredentials.Username;
                                                    ProxyPassword = proxyCredentials.Password;
                                                    break;
                                                }
                                            }

                                            ProxyIPAddress = proxyIPAddresses[0];
                                            ProxyPort = proxyURI.Port;
                                        }
                                    }
                                }
                            }
                            catch (PlatformNotSupportedException)
                            {
                                _log.Warn(".NET on this platform does not support proxying. Will not make any further attempts to test for a proxy configuration.");
                                // This is set process-wide, so every later socket skips proxy
                                // detection.
                                DisableProxy = true;
                            }
                            catch (UriFormatException)
                            {
                                // Hostname cannot form a URI for the proxy check; connect directly.
                            }
                        }
                    }

                    IPEndPoint endpoint;
                    if (ProxyIPAddress != null && ProxyPort != 0)
                    {
                        // Connect to HTTP/HTTPS proxy server
                        endpoint = new IPEndPoint(System.Net.IPAddress.Parse(ProxyIPAddress), ProxyPort);
                    }
                    else
                    {
                        endpoint = new IPEndPoint(System.Net.IPAddress.Parse(ipAddress), port);
                    }

                    socket.BeginConnect(endpoint, (result) =>
                    {
                        // This is the race with the timeout timer. Only the side that stops the
                        // timer first reports a result, so onFailure and onSuccess never both fire
                        // for one connect.
                        if (timer == null || timer.Stop())
                        {
                            if (_IsClosed)
                            {
                                RaiseConnectFailure(onFailure, new Exception("Async socket connect failed. Socket is closed."), false);
                                return;
                            }

                            try
                            {
                                if (socket != null)
                                {
                                    socket.EndConnect(result);

                                    _RemoteIPAddress = ipAddress;
                                    _RemotePort = port;

                                    if (ProxyIPAddress != null)
                                    {                          
                                        // The CONNECT target uses the hostname when there is one,
                                        // otherwise the IP address. For example, "CONNECT
                                        // example.com:443 HTTP/1.1" is sent to the proxy.
                                        string connectString = string.Format("CONNECT {0}:{1} HTTP/1.1\r\n", hostname ?? ipAddress, port.ToString());
                                        connectString += string.Format("Host: {0}:{1}\r\n", hostname ?? ipAddress, port.ToString());
                                        connectString += string.Format("Proxy-Connection: keep-alive\r\n");

                                        string username = ProxyUsername;
                                        string password = ProxyPassword;
                                        if (username != null && password != null)
                                        {
                                            // This is Basic auth: base64 of UTF-8 "user:pass". For
                                            // example, "a:b" encodes to "YTpi".
                                            connectString += string.Format("Proxy-Authorization: Basic {0}\r\n", Base64.Encode(Utf8.Encode(string.Format("{0}:{1}", username, password))));
                                        }
                                        
                                        connectString += "\r\n";

                                        // Send CONNECT message
                                        byte[] connect = Utf8.Encode(connectString);
                                        socket.Send(connect);

                                        // Read HTTP response
                                        byte[] buffer = new byte[1024];
                                        string response = string.Empty;
                                        int read;
                                        // The loop reads until the blank line that ends the
                                        // headers. It stops early if the proxy closes the
                                        // connection, and the status check below then rejects the
                                        // partial response.
                                        while (!response.Contains("\r\n\r\n"))
                                        {
                                            read = Socket.Receive(buffer);
                                            if (read == 0)
                                            {
                                                break;
                                            }
                                            response += Utf8.Decode(buffer, 0, read);
                                        }

                                        // Check if proxy connection succeeded
                                        HttpStatusLine httpStatusLine = ParseHttpStatusLine(response);
                                        // Any non-2xx status, or an unparsable status line (code
                                        // 0), aborts the tunnel.
                                        if (httpStatusLine.StatusCode < 200 || httpStatusLine.StatusCode > 299)
                                        {
                                            throw new Exception(string.Format("Could not initialize proxy tunnel. Response HTTP status is {0}. Response: {1}", httpStatusLine.StatusCode, response));
                                        }
                                    }

                                    // TLS, if enabled, is negotiated only after the proxy tunnel
                                    // is up, so the handshake goes end to end through the tunnel.
                                    SetStream(timeout);
                                    RaiseConnectSuccess(onSuccess);
                                }
                                else
                                {
                                    RaiseConnectFailure(onFailure, new Exception("Async socket connect failed. Socket is unavailable."), false);
                                }
                            }
                            catch (Exception ex)
                            {
                                RaiseConnectFailure(onFailure, new Exception(string.Format("Async socket connect failed. {0}", ex.Message), ex), false);
                            }
                        }
                    }, null);
                }
                catch (Exception ex)
                {
                    // The same ownership rule applies to a synchronous failure. If the timer
                    // already fired, its timeout report stands and this exception is dropped.
                    if (timer == null || timer.Stop())
                    {
                        RaiseConnectFailure(onFailure, new Exception(string.Format("Socket connect failed. {0}", ex.Message), ex), false);
                    }
                }
            }
        }

        #endregion

        #region Send / Receive

        /// <summary>
        /// Gets or sets the certificate.
        /// </summary>
        public static System.Security.Cryptography.X509Certificates.X509Certificate2 Certificate { get; set; }

        private void SetStream(int timeout)
        {
            var socket = Socket;
            if (socket != null)
            {
                Stream = new NetworkStream(socket);

                if (Secure)
                {
                    // The timeouts are raised only for the blocking TLS handshake and then
                    // restored. With timeout <= 0 the existing timeouts apply.
                    int origReceiveTimeout = socket.ReceiveTimeout;
                    int origSendTimeout = socket.SendTimeout;
                    if (timeout > 0)
                    {
                        socket.ReceiveTimeout = timeout;
                        socket.SendTimeout = timeout;
                    }
                    
                    SslStream sslStream = null;
                    if (Server)
                    {
                        var certificate = Certificate;
                        if (certificate == null)
                        {
                            throw new Exception("Cannot secure server socket. TcpSocket.Certificate has not been set.");
                        }
                        sslStream = new SslStream(Stream, false);
                        // A server requires no client certificate and allows TLS 1.0 to 1.2.
                        // Revocation is not checked.
                        sslStream.AuthenticateAsServer(certificate, false, SslProtocols.Tls | SslProtocols.Tls11 | SslProtocols.Tls12, false);
                    }
                    else
                    {
                        sslStream = new SslStream(Stream, false);
                        sslStream.AuthenticateAsClient(RemoteHostname);
                    }

                    // The SSL stream is wrapped in QueuedStream and becomes the Stream used by
                    // Send, SendAsync and ReceiveAsync.
                    Stream = new QueuedStream(sslStream);

                    socket.ReceiveTimeout = origReceiveTimeout;
                    socket.SendTimeout = origSendTimeout;
                }
            }
        }

        /// <summary>
        /// Synchronously sends an array of bytes over the connection.
        /// </summary>
        /// <param name="buffer">The buffer of data to send.</param>
        /// <returns><c>true</c> if the data was sent successfully, otherwise <c>false</c>.</returns>
        public override bool Send(DataBuffer buffer)
        {
            try
            {
                Stream.Write(buffer.Data, buffer.Index, buffer.Length);
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Asynchronously sends an array of bytes over the connection.
        /// </summary>
        /// <param name="buffer">The buffer of data to send.</param>
        /// <param name="timeout">The timeout, in milliseconds, of the send operation.</param>
        /// <param name="onSuccess">Action to execute when the send operation succeeds.</param>
        /// <param name="onFailure">Action to execute when the send operation fails.</param>
        public override void SendAsync(DataBuffer buffer, int timeout, Action0 onSuccess, Action2<Exception, bool> onFailure)
        {
            TimeoutTimer timer = null;

            // This pins the buffer for the async write. Exactly one Free follows, from whichever
            // of the timeout, the completion or the synchronous failure wins the timer race.
            buffer.Keep();

            if (timeout > 0)
            {
                timer = new TimeoutTimer((state) =>
                {
                    try
                    {
                        RaiseSendFailure(onFailure, new Exception("Socket send timed out."), true);
                    }
                    finally
                    {
                        buffer.Free();
                    }
                }, null);
                timer.Start(timeout);
            }

            try
            {
                Stream.BeginWrite(buffer.Data, buffer.Index, buffer.Length, (result) =>
                {
                    // If the timeout fired first, it has already reported the failure and freed
                    // the buffer, so this callback does nothing.
                    if (timer == null || timer.Stop())
                    {
                        try
                        {
                            if (_IsClosed)
                            {
                                RaiseSendFailure(onFailure, new Exception("Async socket send failed. Socket is closed."), false);
                                return;
                            }

                            try
                            {
                                Stream.EndWrite(result);
                                RaiseSendSuccess(onSuccess);
                            }
                            catch (Exception ex)
                            {
                                RaiseSendFailure(onFailure, new Exception(string.Format("Async socket send failed. {0}", ex.Message), ex), false);
                            }
                        }
                        finally
                        {
                            buffer.Free();
                        }
                    }
                }, null);
            }
            catch (Exception ex)
            {
                if (timer == null || timer.Stop())
                {
                    try
                    {
                        RaiseSendFailure(onFailure, new Exception(string.Format("Socket send failed. {0}", ex.Message), ex), false);
                    }
                    finally
                    {
                        buffer.Free();
                    }
                }
            }
        }

        /// <summary>
        /// Begins an continuous, asynchronous operation to receive data on the connection.
        /// </summary>
        /// <param name="timeout">The timeout, in milliseconds, of each receive operation.</param>
        public override void ReceiveAsync(int timeout)
        {
            TimeoutTimer timer = null;

            Action1<DataBuffer> onSuccess = OnReceiveSuccess;
            Action2<Exception, bool> onFailure = OnReceiveFailure;

            // sync fields
            var receiveBuffer = DataBufferPool.Instance.Take(2048);

            if (timeout > 0)
            {
                timer = new TimeoutTimer((state) =>
                {
                    try
                    {
                        RaiseReceiveFailure(onFailure, new Exception("Socket receive timed out."), true);
                    }
                    finally
                    {
                        receiveBuffer.Free();
                    }
                }, null);
                timer.Start(timeout);
            }

            try
            {
                Stream.BeginRead(receiveBuffer.Data, receiveBuffer.Index, receiveBuffer.Length, (result) =>
                {
                    if (timer == null || timer.Stop())
                    {
                        try
                        {
                            if (_IsClosed)
                            {
                                RaiseReceiveFailure(onFailure, new Exception("Async socket receive failed. Socket is closed."), false);
                                return;
                            }

                            try
                            {
                                int bytesRead = Stream.EndRead(result);
                                // Zero bytes from EndRead means the peer shut down gracefully, so
                                // the socket is closed before the failure is raised.
                                if (bytesRead == 0)
                                {
                                    Close();
                                    RaiseReceiveFailure(onFailure, new Exception("TCP Connection closed."), false);
                                }
                                else
                                {
                                    RaiseReceiveSuccess(onSuccess, receiveBuffer.Subset(0, bytesRead));
                                }
                            }
                            catch (Exception ex)
                            {
                                // Stream read errors wrap the SocketException, so the inner
                                // exception is checked. Only abort and reset close the socket;
                                // other errors leave it open.
                                if (ex.InnerException is SocketException)
                                {
                                    var socketException = (SocketException)ex.InnerException;
                                    if (socketException.SocketErrorCode == SocketError.ConnectionAborted || socketException.SocketErrorCode == SocketError.ConnectionReset)
                                    {
                                        Close();
                                    }
                                }

                                RaiseReceiveFailure(onFailure, new Exception(string.Format("Async socket receive failed. {0}", ex.Message), ex), false);
                            }
                        }
                        finally
                        {
                            receiveBuffer.Free();
                        }
                    }
                }, null);
            }
            catch (Exception ex)
            {
                if (timer == null || timer.Stop())
                {
                    try
                    {
                        if (ex.InnerException is SocketException)
                        {
                            var socketException = (SocketException)ex.InnerException;
                            if (socketException.SocketErrorCode == SocketError.ConnectionAborted || socketException.SocketErrorCode == SocketError.ConnectionReset)
                            {
                                Close();
                            }
                        }

                        RaiseReceiveFailure(onFailure, new Exception(string.Format("Socket receive failed. {0}", ex.Message), ex), false);
                    }
                    finally
                    {
                        receiveBuffer.Free();
                    }
                }
            }
        }

        #endregion

        #region Other Methods

        /// <summary>
        /// Closes the underlying socket.
        /// </summary>
        public override void Close()
        {
            lock (_IsClosedLock)
            {
                if (_IsClosed)
                {
                    return;
                }

                // Only the first caller gets past this point, so the stream and socket are closed
                // exactly once. Pending async callbacks then see _IsClosed and report failure.
                _IsClosed = true;
            }

            var stream = Stream;
            if (stream != null)
            {
                stream.Close();
            }
            var socket = Socket;
            if (socket != null)
            {
                socket.Close();
            }
        }

        #endregion

        #region HTTP Proxy Status Line Parsing

        internal struct HttpStatusLine
        {
            public string HttpVersion { get; set; }
            public int StatusCode { get; set; }
            public string ReasonPhrase { get; set; }
        }

        internal static HttpStatusLine ParseHttpStatusLine(string response)
        {
            var result = new HttpStatusLine()
            {
                HttpVersion = null,
                StatusCode = 0,
                ReasonPhrase = null
            };

            if (response != null)
            {
                // Parse status line: HTTP-Version SP Status-Code SP Reason-Phrase CRLF
                string remaining = response;

                // Get status line substring only
                int endOfStatusLineIndex = response.IndexOf("\r\n");
                if (endOfStatusLineIndex != -1)
                {
                    // Only the first line is parsed. For "HTTP/1.1 200 Connection established",
                    // this gives version "HTTP/1.1", code 200 and the reason phrase.
                    remaining = response.Substring(0, endOfStatusLineIndex);
                }

                int nextSpaceIndex = remaining.IndexOf(" ");
                if (nextSpaceIndex == -1)
                {
                    result.HttpVersion = remaining;
                }
                else
                {
                    result.HttpVersion = remaining.Substring(0, nextSpaceIndex);
                    remaining = remaining.Substring(nextSpaceIndex + 1);

                    nextSpaceIndex = remaining.IndexOf(" ");
                    if (nextSpaceIndex == -1)
                    {
                        result.StatusCode = ParseStatusCode(remaining);
                    }
                    else
                    {
                        result.StatusCode = ParseStatusCode(remaining.Substring(0, nextSpaceIndex));
                        result.ReasonPhrase = remaining.Substring(nextSpaceIndex + 1);
                    }
                }
            }

            return result;
        }

        private static int ParseStatusCode(string statusCodeString)
        {
            var result = 0;
            // A non-numeric code leaves 0, which callers treat as failure.
            int.TryParse(statusCodeString, out result);
            return result;
        }

        #endregion
    }
}
