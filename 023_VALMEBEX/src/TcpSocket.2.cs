/*
 * Wraps one TCP socket and the stream over it, which can be client-side TLS, and runs accept,
 * connect, send and receive as Begin/End operations whose outcome goes to handlers on an args
 * object. Each async operation follows the same path. The public method can start a TimeoutTimer
 * and park it on the args under TimerKey, then begins the operation. The callback takes the timer
 * back, stops it, and then reports. A report is always a success or failure handler followed by a
 * complete handler. The stream exists only after SetStream, which runs when a connect finishes or
 * when an accepted socket is wrapped, and Close sets a flag that later callbacks check before
 * finishing.
 */
using System;
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Runtime.InteropServices;
using System.Security.Cryptography.X509Certificates;

namespace VALMEBEX
{
    /// <summary>
    /// An instance is either a listening or connecting socket built by the three-flag constructor,
    /// or the server side of an accepted connection built from an existing Socket.
    /// </summary>
    [ComVisible(true)]
    public class TcpSocket
    {
        #region Public/Friend Members

        public bool IsServer
        {
            get
            {
                return _IsServer;
            }
        }

        public bool IsSecure
        {
            get
            {
                return _IsSecure;
            }
        }

        public bool IPv6
        {
            get
            {
                return _IPv6;
            }
        }

        /// <summary>
        /// Reads the live socket each time and caches the result. After Close, or before Bind when
        /// LocalEndPoint is null, the read throws and is swallowed, so the last value seen is
        /// returned, or 0 if none was ever read.
        /// </summary>
        public int LocalPort
        {
            get
            {
                try
                {
                    Socket socket = Socket;
                    if (socket != null)
                    {
                        _LocalPort = ((IPEndPoint)(socket.LocalEndPoint)).Port;
                    }
                }
                catch (Exception)
                {

                }
                return _LocalPort;
            }
        }

        /// <summary>
        /// Same caching as LocalPort: the last address read is returned, or null if the socket
        /// never had a local endpoint.
        /// </summary>
        public string LocalIPAddress
        {
            get
            {
                try
                {
                    Socket socket = Socket;
                    if (socket != null)
                    {
                        _LocalIPAddress = ((IPEndPoint)(socket.LocalEndPoint)).Address.ToString();
                    }
                }
                catch (Exception)
                {

                }
                return _LocalIPAddress;
            }
        }

        /// <summary>
        /// Cached like LocalPort. Before a connection exists it stays 0, and after Close it keeps
        /// the port of the last connected peer.
        /// </summary>
        public int RemotePort
        {
            get
            {
                try
                {
                    Socket socket = Socket;
                    if (socket != null)
                    {
                        _RemotePort = ((IPEndPoint)(socket.RemoteEndPoint)).Port;
                    }
                }
                catch (Exception)
                {

                }
                return _RemotePort;
            }
        }

        /// <summary>
        /// Besides reporting the peer, this value becomes the TLS target host in SetStream when
        /// ServerName is null.
        /// </summary>
        public string RemoteIPAddress
        {
            get
            {
                try
                {
                    Socket socket = Socket;
                    if (socket != null)
                    {
                        _RemoteIPAddress = ((IPEndPoint)(socket.RemoteEndPoint)).Address.ToString();
                    }
                }
                catch (Exception)
                {

                }
                return _RemoteIPAddress;
            }
        }

        /// <summary>
        /// Host name the server certificate is checked against. It must be set before a secure
        /// connect completes, because SetStream reads it at that moment.
        /// </summary>
        public string ServerName { get; set; }

        /// <summary>
        /// Read under the same lock Close uses to set the flag, so a caller never sees a
        /// half-finished test-and-set.
        /// </summary>
        public bool IsClosed
        {
            get
            {
                lock (_IsClosedLock)
                {
                    return _IsClosed;
                }
            }
        }

        #endregion

        #region Private Members
        
        private object _IsClosedLock = new object();

        private bool _IsServer;
        private bool _IsSecure;
        private bool _IPv6;
        private int _LocalPort;
        private int _RemotePort;
        private string _LocalIPAddress;
        private string _RemoteIPAddress;
        private bool _IsClosed;

        /// <summary>
        /// Shared by every ReceiveAsync on this instance, and one read fills at most its 65536
        /// bytes.
        /// </summary>
        private byte[] ReceiveBuffer = new byte[65536];
        /// <summary>
        /// Key for the pending TimeoutTimer on an args object, from the begin call until its
        /// callback removes it.
        /// </summary>
        private string TimerKey = "fm.timer";
        private Socket Socket;
        /// <summary>
        /// Either a NetworkStream or an SslStream over one. It is null until SetStream runs, so the
        /// stream-based send and receive calls need a finished connect or an accepted socket first.
        /// </summary>
        private System.IO.Stream Stream;

        #endregion

        #region Public/Friend Methods

        /// <summary>
        /// Creates an unconnected socket whose family follows ipv6, and no stream yet. The secure
        /// flag has no effect until SetStream runs after a connect.
        /// </summary>
        public TcpSocket(bool server, bool ipv6, bool secure)
        {
            _IsServer = server;
            _IPv6 = ipv6;
            _IsSecure = secure;
            Socket = new Socket((this.IPv6 ? AddressFamily.InterNetworkV6 : AddressFamily.InterNetwork), SocketType.Stream, ProtocolType.Tcp);
        }

        /// <summary>
        /// Wraps an accepted socket. _IsSecure stays false, so its stream is a plain NetworkStream,
        /// which needs the socket to be connected already.
        /// </summary>
        public TcpSocket(Socket socket)
        {
            _IsServer = false;
            _IPv6 = (socket.AddressFamily == AddressFamily.InterNetworkV6);
            Socket = socket;
            SetStream();
        }

        /// <summary>
        /// The address must be a literal IP, because it goes through IPAddress.Parse. A port
        /// already in use is reported through the out flag instead of an exception.
        /// </summary>
        public void Bind(string ipAddress, int port, out bool addressInUse)
        {
            try
            {
                Socket socket = Socket;
                if (socket != null)
                {
                    socket.Bind(new IPEndPoint(IPAddress.Parse(ipAddress), port));
                    addressInUse = false;
                }
                else
                {
                    throw new Exception("Socket not available.");
                }
            }
            catch (SocketException ex)
            {
                // Only error code 10048 becomes addressInUse = true and every other socket error
                // is rethrown. The plain Exception for a null Socket is not a SocketException, so
                // it passes straight through this catch.
                if (ex.ErrorCode == 10048)
                {
                    addressInUse = true;
                }
                else
                {
                    throw ex;
                }
            }
        }

        /// <summary>
        /// Begins exactly one accept, so the caller must call again for each further connection,
        /// and the socket must already be listening. When Socket is null, no handler is raised at
        /// all.
        /// </summary>
        public void AcceptAsync(TcpAcceptArgs acceptArgs)
        {
            Socket socket = Socket;
            if (socket != null)
            {
                socket.BeginAccept(new AsyncCallback(AcceptAsyncCallback), acceptArgs);
            }
        }

        private void AcceptAsyncCallback(IAsyncResult result)
        {
            TcpAcceptArgs acceptArgs = (TcpAcceptArgs)(result.AsyncState);
            try
            {
                Socket socket = Socket;
                if (socket != null)
                {
                    Socket acceptSocket = socket.EndAccept(result);
                    // Wrapping the accepted Socket runs SetStream at once, so the new TcpSocket
                    // can send and receive immediately. The success args carry both this listener
                    // and the new connection.
                    RaiseAcceptSuccess(acceptArgs, new TcpSocket(acceptSocket));
                    RaiseAcceptComplete(acceptArgs);
                }
                else
                {
                    RaiseAcceptFailure(acceptArgs, new Exception(String.Format("Socket accept failed. Socket is not available.")));
                    RaiseAcceptComplete(acceptArgs);
                }
            }
            catch (Exception ex)
            {
                RaiseAcceptFailure(acceptArgs, new Exception(String.Format("Socket accept failed. {0}", ex.Message), ex));
                RaiseAcceptComplete(acceptArgs);
            }
        }

        /// <summary>
        /// Like AcceptAsync, a null Socket means nothing is started and no handler is raised.
        /// </summary>
        public void ConnectAsync(TcpConnectArgs connectArgs)
        {
            Socket socket = Socket;
            if (socket != null)
            {
                TimeoutTimer timeoutTimer = null;
                // The timer starts before BeginConnect, so the timeout covers the whole attempt
                // including the TLS handshake in the callback.
                if (connectArgs.WillTimeout)
                {
                    timeoutTimer = new TimeoutTimer(ConnectAsyncTimeout, connectArgs);
                    timeoutTimer.Start(connectArgs.Timeout);
                    connectArgs.SetDynamicValue(TimerKey, timeoutTimer);
                }
                try
                {
                    // Only literal addresses are accepted, with no name lookup. A parse failure or
                    // a BeginConnect exception is caught below and reported as a connect failure.
                    socket.BeginConnect(new IPEndPoint(IPAddress.Parse(connectArgs.IPAddress), connectArgs.Port), new AsyncCallback(ConnectAsyncCallback), connectArgs);
                }
                catch (Exception ex)
                {
                    // With a timer present, the failure is reported only when Stop returns true.
                    // Otherwise this path raises nothing and leaves the report to the timer's
                    // handler.
                    if ((timeoutTimer == null) || (timeoutTimer.Stop()))
                    {
                        RaiseConnectFailure(connectArgs, new Exception(String.Format("Socket connect failed. {0}", ex.Message), ex), false);
                        RaiseConnectComplete(connectArgs);
                    }
                }
            }
        }

        private void ConnectAsyncCallback(IAsyncResult result)
        {
            TcpConnectArgs connectArgs = (TcpConnectArgs)(result.AsyncState);
            TimeoutTimer timeoutTimer = null;
            // The timer is removed from the args before anything else, so a reused args object
            // does not carry it into the next call.
            if (connectArgs.WillTimeout)
            {
                timeoutTimer = (TimeoutTimer)(connectArgs.GetDynamicValue(TimerKey));
                connectArgs.UnsetDynamicValue(TimerKey);

            }
            if ((timeoutTimer == null) || (timeoutTimer.Stop()))
            {
                // If Close ran while the connect was pending, failure is reported without calling
                // EndConnect.
                if (_IsClosed)
                {
                    RaiseConnectFailure(connectArgs, new Exception("Async socket connect failed. Socket is closed."), false);
                    RaiseConnectComplete(connectArgs);
                    return;
                }
                try
                {
                    Socket socket = this.Socket;
                    if (socket != null)
                    {
                        socket.EndConnect(result);
                        // SetStream performs the TLS handshake synchronously inside this callback.
                        // A handshake or certificate failure therefore lands in the catch below
                        // and is reported as a connect failure, not a success.
                        SetStream();
                        RaiseConnectSuccess(connectArgs);
                        RaiseConnectComplete(connectArgs);
                    }
                    else
                    {
                        RaiseConnectFailure(connectArgs, new Exception("Async socket connect failed. Socket not available."), false);
                        RaiseConnectComplete(connectArgs);
                    }
                }
                catch (Exception ex)
                {
                    RaiseConnectFailure(connectArgs, new Exception(String.Format("Async socket connect failed. {0}", ex.Message), ex), false);
                    RaiseConnectComplete(connectArgs);
                }
            }
        }

        /// <summary>
        /// Reports the timeout with TimedOut set. It does not cancel the pending BeginConnect or
        /// close the socket.
        /// </summary>
        private void ConnectAsyncTimeout(object state)
        {
            TcpConnectArgs connectArgs = (TcpConnectArgs)(state);
            RaiseConnectFailure(connectArgs, new Exception("Socket connect timed out."), true);
            RaiseConnectComplete(connectArgs);
        }

        private void SetStream()
        {
            Socket socket = this.Socket;
            if (socket != null)
            {
                Stream = new NetworkStream(socket);
                if (IsSecure)
                {
                    // leaveInnerStreamOpen is false, so closing the SslStream also closes the
                    // NetworkStream under it.
                    SslStream sslStream = new SslStream(Stream, false, new RemoteCertificateValidationCallback(
                        (sender, certificate, chain, sslPolicyErrors) =>
                        {
                            // The certificate must be valid and issued for the host that was asked for.
                            return sslPolicyErrors == SslPolicyErrors.None;
                        }
                        ));
                    // Blocks until the handshake ends. For example, with ServerName null the
                    // remote address string is used as the host, so the certificate must match
                    // that address or the validation callback rejects it.
                    sslStream.AuthenticateAsClient(ServerName ?? RemoteIPAddress);
                    Stream = sslStream;
                }
            }
        }

        /// <summary>
        /// Synchronous, and it blocks until the whole buffer is written. Before a stream exists it
        /// silently does nothing.
        /// </summary>
        public void Send(byte[] buffer)
        {
            System.IO.Stream stream = this.Stream;
            if (stream != null)
            {
                stream.Write(buffer, 0, buffer.Length);
            }
        }

        /// <summary>
        /// Unlike ConnectAsync, the stream is not null-checked here. Calling before a connect
        /// throws NullReferenceException inside the try, and that is reported as a send failure.
        /// </summary>
        public void SendAsync(TcpSendArgs sendArgs)
        {
            TimeoutTimer timeoutTimer = null;
            if (sendArgs.WillTimeout)
            {
                timeoutTimer = new TimeoutTimer(SendAsyncTimeout, sendArgs);
                timeoutTimer.Start(sendArgs.Timeout);
                sendArgs.SetDynamicValue(TimerKey, timeoutTimer);
            }
            try
            {
                // The whole buffer is always written, from offset 0 to its length.
                Stream.BeginWrite(sendArgs.Buffer, 0, sendArgs.Buffer.Length, new AsyncCallback(SendAsyncCallback), sendArgs);
            }
            catch (Exception ex)
            {
                // Same rule as in ConnectAsync: a synchronous failure is reported only if there is
                // no timer or Stop returns true.
                if ((timeoutTimer == null) || (timeoutTimer.Stop()))
                {
                    RaiseSendFailure(sendArgs, new Exception(String.Format("Socket send failed. {0}", ex.Message), ex), false);
                    RaiseSendComplete(sendArgs);
                }
            }
        }

        private void SendAsyncCallback(IAsyncResult result)
        {
            TcpSendArgs sendArgs = (TcpSendArgs)(result.AsyncState);

            TimeoutTimer timeoutTimer = null;
            if (sendArgs.WillTimeout)
            {
                timeoutTimer = (TimeoutTimer)(sendArgs.GetDynamicValue(TimerKey));
                sendArgs.UnsetDynamicValue(TimerKey);
            }
            // Only the path that stops the timer reports, so success and timeout are not both
            // raised from here.
            if ((timeoutTimer == null) || (timeoutTimer.Stop()))
            {
                // A send finishing after Close is reported as a failure, and EndWrite is not
                // called.
                if (_IsClosed)
                {
                    RaiseSendFailure(sendArgs, new Exception("Async socket send failed. Socket is closed."), false);
                    RaiseSendComplete(sendArgs);
                    return;
                }
                try
                {
                    Stream.EndWrite(result);
                    RaiseSendSuccess(sendArgs);
                    RaiseSendComplete(sendArgs);
                }
                catch (Exception ex)
                {
                    RaiseSendFailure(sendArgs, new Exception(String.Format("Async socket send failed. {0}", ex.Message), ex), false);
                    RaiseSendComplete(sendArgs);
                }
            }
        }

        /// <summary>
        /// Raises failure with TimedOut set. The BeginWrite stays pending and the stream stays
        /// open.
        /// </summary>
        private void SendAsyncTimeout(object state)
        {
            TcpSendArgs sendArgs = (TcpSendArgs)(state);
            RaiseSendFailure(sendArgs, new Exception("Socket send timed out."), true);
            RaiseSendComplete(sendArgs);
        }

        /// <summary>
        /// All reads share ReceiveBuffer, so keep at most one receive outstanding per instance. A
        /// second overlapping read would write into the same bytes.
        /// </summary>
        public void ReceiveAsync(TcpReceiveArgs receiveArgs)
        {
            TimeoutTimer timeoutTimer = null;
            if (receiveArgs.WillTimeout)
            {
                timeoutTimer = new TimeoutTimer(ReceiveAsyncTimeout, receiveArgs);
                timeoutTimer.Start(receiveArgs.Timeout);
                receiveArgs.SetDynamicValue(TimerKey, timeoutTimer);
            }
            try
            {
                // A null Stream throws here inside the try and is reported as a receive failure,
                // the same as in SendAsync.
                Stream.BeginRead(ReceiveBuffer, 0, ReceiveBuffer.Length, new AsyncCallback(ReceiveAsyncCallback), receiveArgs);
            }
            catch (Exception ex)
            {
                if ((timeoutTimer == null) || (timeoutTimer.Stop()))
                {
                    RaiseReceiveFailure(receiveArgs, new Exception(String.Format("Socket receive failed. {0}", ex.Message), ex), false);
                    RaiseReceiveComplete(receiveArgs);
                }
            }
        }

        private void ReceiveAsyncCallback(IAsyncResult result)
        {
            TcpReceiveArgs receiveArgs = (TcpReceiveArgs)(result.AsyncState);

            TimeoutTimer timeoutTimer = null;
            if (receiveArgs.WillTimeout)
            {
                timeoutTimer = (TimeoutTimer)(receiveArgs.GetDynamicValue(TimerKey));
                receiveArgs.UnsetDynamicValue(TimerKey);
            }
            if ((timeoutTimer == null) || (timeoutTimer.Stop()))
            {
                // A read finishing after Close is reported as a failure without calling EndRead,
                // so the bytes it got are not delivered.
                if (_IsClosed)
                {
                    RaiseReceiveFailure(receiveArgs, new Exception("Async socket receive failed. Socket is closed."), false);
                    RaiseReceiveComplete(receiveArgs);
                    return;
                }
                try
                {
                    // EndRead returns 0 when the peer has closed its side, and that arrives as a
                    // success with an empty buffer.
                    int length = Stream.EndRead(result);
                    byte[] buffer = new byte[length];
                    // For example, a 1200-byte read copies the first 1200 bytes of ReceiveBuffer
                    // into a new 1200-byte array. The handler owns that copy, and the next receive
                    // may reuse ReceiveBuffer.
                    Array.Copy(ReceiveBuffer, 0, buffer, 0, length);
                    RaiseReceiveSuccess(receiveArgs, buffer);
                    RaiseReceiveComplete(receiveArgs);
                }
                catch (Exception ex)
                {
                    RaiseReceiveFailure(receiveArgs, new Exception(String.Format("Async socket receive failed. {0}", ex.Message), ex), false);
                    RaiseReceiveComplete(receiveArgs);
                }
            }
        }

        /// <summary>
        /// Raises failure with TimedOut set. The pending BeginRead is not cancelled, so the shared
        /// buffer may still be filled later.
        /// </summary>
        private void ReceiveAsyncTimeout(object state)
        {
            TcpReceiveArgs receiveArgs = (TcpReceiveArgs)(state);
            RaiseReceiveFailure(receiveArgs, new Exception("Socket receive timed out."), true);
            RaiseReceiveComplete(receiveArgs);
        }

        /// <summary>
        /// The test-and-set under the lock lets only the first call go on, and later calls return
        /// at once. The stream closes before the socket, and callbacks still pending then see
        /// _IsClosed and report failure.
        /// </summary>
        public void Close()
        {
            lock (_IsClosedLock)
            {
                if (_IsClosed)
                {
                    return;
                }
                _IsClosed = true;
            }
            System.IO.Stream stream = Stream;
            Socket socket = Socket;
            if (stream != null)
            {
                stream.Close();
            }
            if (socket != null)
            {
                socket.Close();
            }
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// Each Raise helper skips a null handler. Otherwise it builds new event args carrying the
        /// request's DynamicProperties and State, with Socket set to this instance.
        /// </summary>
        private void RaiseAcceptSuccess(TcpAcceptArgs acceptArgs, TcpSocket acceptSocket)
        {
            if (acceptArgs.OnSuccess != null)
            {
                acceptArgs.OnSuccess(new TcpAcceptSuccessArgs
                {
                    DynamicProperties = acceptArgs.DynamicProperties,
                    Socket = this,
                    State = acceptArgs.State,
                    AcceptSocket = acceptSocket
                });
            }
        }

        private void RaiseAcceptFailure(TcpAcceptArgs acceptArgs, Exception exception)
        {
            if (acceptArgs.OnFailure != null)
            {
                acceptArgs.OnFailure(new TcpAcceptFailureArgs
                {
                    DynamicProperties = acceptArgs.DynamicProperties,
                    Socket = this,
                    State = acceptArgs.State,
                    Exception = exception
                });
            }
        }

        private void RaiseAcceptComplete(TcpAcceptArgs acceptArgs)
        {
            if (acceptArgs.OnComplete != null)
            {
                acceptArgs.OnComplete(new TcpAcceptCompleteArgs
                {
                    DynamicProperties = acceptArgs.DynamicProperties,
                    Socket = this,
                    State = acceptArgs.State
                });
            }
        }

        private void RaiseConnectSuccess(TcpConnectArgs connectArgs)
        {
            if (connectArgs.OnSuccess != null)
            {
                connectArgs.OnSuccess(new TcpConnectSuccessArgs
                {
                    DynamicProperties = connectArgs.DynamicProperties,
                    Socket = this,
                    State = connectArgs.State,
                    Timeout = connectArgs.Timeout
                });
            }
        }

        /// <summary>
        /// timedOut is true only on the timer path, and false for errors thrown by the socket, the
        /// stream or the TLS handshake.
        /// </summary>
        private void RaiseConnectFailure(TcpConnectArgs connectArgs, Exception exception, bool timedOut)
        {
            if (connectArgs.OnFailure != null)
            {
                connectArgs.OnFailure(new TcpConnectFailureArgs
                {
                    DynamicProperties = connectArgs.DynamicProperties,
                    Socket = this,
                    State = connectArgs.State,
                    Timeout = connectArgs.Timeout,
                    Exception = exception,
                    TimedOut = timedOut
                });
            }
        }

        /// <summary>
        /// In every connect path, complete is raised right after either success or failure, so
        /// shared cleanup can go in this handler.
        /// </summary>
        private void RaiseConnectComplete(TcpConnectArgs connectArgs)
        {
            if (connectArgs.OnComplete != null)
            {
                connectArgs.OnComplete(new TcpConnectCompleteArgs
                {
                    DynamicProperties = connectArgs.DynamicProperties,
                    Socket = this,
                    State = connectArgs.State,
                    Timeout = connectArgs.Timeout
                });
            }
        }

        /// <summary>
        /// The args carry the original request buffer, and a successful write sent all of it.
        /// </summary>
        private void RaiseSendSuccess(TcpSendArgs sendArgs)
        {
            if (sendArgs.OnSuccess != null)
            {
                sendArgs.OnSuccess(new TcpSendSuccessArgs
                {
                    DynamicProperties = sendArgs.DynamicProperties,
                    Socket = this,
                    State = sendArgs.State,
                    Buffer = sendArgs.Buffer,
                    Timeout = sendArgs.Timeout
                });
            }
        }

        /// <summary>
        /// Buffer is the unsent request buffer, so a failure handler can retry with the same bytes.
        /// </summary>
        private void RaiseSendFailure(TcpSendArgs sendArgs, Exception exception, bool timedOut)
        {
            if (sendArgs.OnFailure != null)
            {
                sendArgs.OnFailure(new TcpSendFailureArgs
                {
                    DynamicProperties = sendArgs.DynamicProperties,
                    Socket = this,
                    State = sendArgs.State,
                    Buffer = sendArgs.Buffer,
                    Timeout = sendArgs.Timeout,
                    Exception = exception,
                    TimedOut = timedOut
                });
            }
        }

        private void RaiseSendComplete(TcpSendArgs sendArgs)
        {
            if (sendArgs.OnComplete != null)
            {
                sendArgs.OnComplete(new TcpSendCompleteArgs
                {
                    DynamicProperties = sendArgs.DynamicProperties,
                    Socket = this,
                    State = sendArgs.State,
                    Buffer = sendArgs.Buffer,
                    Timeout = sendArgs.Timeout
                });
            }
        }

        /// <summary>
        /// buffer is the trimmed copy made in ReceiveAsyncCallback, never ReceiveBuffer itself, and
        /// its length is the count of bytes read.
        /// </summary>
        private void RaiseReceiveSuccess(TcpReceiveArgs receiveArgs, byte[] buffer)
        {
            if (receiveArgs.OnSuccess != null)
            {
                receiveArgs.OnSuccess(new TcpReceiveSuccessArgs
                {
                    DynamicProperties = receiveArgs.DynamicProperties,
                    Socket = this,
                    State = receiveArgs.State,
                    Buffer = buffer,
                    Timeout = receiveArgs.Timeout
                });
            }
        }

        /// <summary>
        /// No buffer is passed on failure, even when the timer fires while bytes are still
        /// arriving.
        /// </summary>
        private void RaiseReceiveFailure(TcpReceiveArgs receiveArgs, Exception exception, bool timedOut)
        {
            if (receiveArgs.OnFailure != null)
            {
                receiveArgs.OnFailure(new TcpReceiveFailureArgs
                {
                    DynamicProperties = receiveArgs.DynamicProperties,
                    Socket = this,
                    State = receiveArgs.State,
                    Timeout = receiveArgs.Timeout,
                    Exception = exception,
                    TimedOut = timedOut
                });
            }
        }

        /// <summary>
        /// Raised after every receive success or failure, including the closed-socket and timeout
        /// paths.
        /// </summary>
        private void RaiseReceiveComplete(TcpReceiveArgs receiveArgs)
        {
            if (receiveArgs.OnComplete != null)
            {
                receiveArgs.OnComplete(new TcpReceiveCompleteArgs
                {
                    DynamicProperties = receiveArgs.DynamicProperties,
                    Socket = this,
                    State = receiveArgs.State,
                    Timeout = receiveArgs.Timeout
                });
            }
        }

        #endregion

    }
}
