/*
 * Implements a client WebSocket over an asynchronous TCP socket. Open resolves the host, connects,
 * sends an HTTP upgrade request and checks for a 101 response; after that, Listen keeps reading
 * frames. Received bytes build up in a shared buffer that ProcessReceiveBuffer splits into frames.
 * It joins fragments back together and passes text, binary, ping and close frames to the callbacks
 * held in the open arguments. Send builds and masks outgoing frames, then either writes them at
 * once or adds them to a queue that SendNowSuccess empties one frame at a time. A single lock
 * guards the open, opening, closing and sending flags and the queue, and Close sends a close frame
 * before shutting the socket and reporting completion.
 */
using System;
using System.Text;
using System.Collections.Specialized;
using System.Runtime.InteropServices;
using System.Collections.Generic;

namespace VALMEBEX
{
    #region Structures

    /// <summary>
    /// Pairs the caller's send arguments with the complete framed and masked bytes, so a queued
    /// frame can later be written by SendNow with the caller's own timeout.
    /// </summary>
    internal class WebSocketSendState
    {
        public WebSocketSendArgs SendArgs { get; set; }
        /// <summary>
        /// Complete wire bytes of one frame, header and mask key included; BufferedAmount adds up
        /// these lengths.
        /// </summary>
        public byte[] RequestBytes { get; set; }
    }

    #endregion
    #region WebSocket

    [ComVisible(true)]
    public class WebSocket : BaseWebSocket
    {
        #region Fields (WebSocket)

        /// <summary>
        /// Set only when the handshake response passes validation, and cleared in the
        /// non-initiating branch of Close.
        /// </summary>
        private bool _IsOpen;
        /// <summary>
        /// Taken in Open from the wss scheme and passed to the TcpSocket constructor.
        /// </summary>
        private bool _Secure;
        private Uri RequestUri;
        private TcpSocket Socket;
        private WebSocketOpenArgs OpenArgs;
        /// <summary>
        /// Random base64 key sent in the handshake. The next field holds the value the server must
        /// echo in Sec-WebSocket-Accept; both are fixed in the constructor.
        /// </summary>
        private string SecWebSocketKey;
        private string SecWebSocketAccept;
        /// <summary>
        /// Opening covers the time from Open until the handshake ends. Closing covers the time from
        /// a close frame being sent or received until the socket is shut. Sending is true while a
        /// write is in flight, which makes other sends queue.
        /// </summary>
        private bool Opening;
        private bool Closing;
        private bool Sending;
        /// <summary>
        /// Bytes read but not yet consumed, first for the handshake response and then for frames.
        /// Bytes that arrive after the header terminator stay here for frame parsing.
        /// </summary>
        private ByteCollection ReceiveBuffer;
        /// <summary>
        /// Frames waiting for the connection to open or for the current write to finish, kept in
        /// send order.
        /// </summary>
        private List<WebSocketSendState> SendQueue;
        /// <summary>
        /// Error stored by CloseWithException and reported through the stream failure callback once
        /// the close completes.
        /// </summary>
        private Exception Exception;

        #endregion
        #region Fields (Locks)

        /// <summary>
        /// Guards the state flags, the send queue and the transitions between opening, open and
        /// closing.
        /// </summary>
        private object StateLock = new object();

        #endregion
        #region Fields (Other)

        /// <summary>
        /// Blank line that ends the HTTP response headers; HandshakeReceiveSuccess searches the
        /// buffer for it.
        /// </summary>
        private byte[] HandshakeEndOfResponse = Encoding.UTF8.GetBytes("\r\n\r\n");
        /// <summary>
        /// Source of the four-byte masking key put on each outgoing frame.
        /// </summary>
        private Random SendingRandomizer = new Random();

        #endregion
        #region Fragmented Message

        /// <summary>
        /// Payload of a message split across non-final frames. The next field keeps the type from
        /// its first frame, because continuation frames carry opcode 0.
        /// </summary>
        private ByteCollection FragmentedMessageBytes;
        private WebSocketFrameType FragmentedMessageType;

        #endregion

        #region Properties (Static)

        /// <summary>
        /// Always returns true.
        /// </summary>
        public static bool Exists
        {
            get
            {
                return true;
            }
        }

        #endregion
        #region Properties (Local)

        public string Protocol { get; private set; }

        #endregion
        #region Properties (Base)

        /// <summary>
        /// Adds up, under the lock, the byte lengths of all frames still held in the send queue.
        /// </summary>
        public override int BufferedAmount
        {
            get
            {
                lock (StateLock)
                {
                    int amount = 0;
                    foreach (WebSocketSendState state in SendQueue)
                    {
                        amount = amount + state.RequestBytes.Length;
                    }
                    return amount;
                }
            }
        }

        public override bool IsOpen
        {
            get
            {
                return _IsOpen;
            }
        }

        public override bool Secure
        {
            get
            {
                return _Secure;
            }
        }

        #endregion
        #region Properties (Private)

        /// <summary>
        /// Uses the URI's port. When the URI reports no positive port, for example -1, wss falls
        /// back to 443 and any other scheme to 80.
        /// </summary>
        private int ServerPort
        {
            get
            {
                int port = RequestUri.Port;
                if (port <= 0)
                {
                    port = (RequestUri.Scheme == "wss" ? 443 : 80);
                }
                return port;
            }
        }

        #endregion

        #region Constructors

        public WebSocket(string requestUrl)
            : this(requestUrl, null)
        {
        }

        /// <summary>
        /// Builds the handshake key from the 16 bytes of a new GUID. It then precomputes the
        /// expected accept value: base64 of the SHA-1 of the key joined with the protocol's fixed
        /// GUID.
        /// </summary>
        public WebSocket(string requestUrl, string protocol)
        {
            try
            {
                RequestUri = new Uri(requestUrl);
            }
            catch (Exception)
            {
            }
            // A null protocol sends no Sec-WebSocket-Protocol header and lets validation accept
            // any protocol the server names. An empty one also sends no header.
            this.Protocol = protocol;
            SecWebSocketKey = Crypto.Base64Encode(Guid.NewGuid().ToByteArray());
            SecWebSocketAccept = Crypto.Base64Encode(Crypto.Sha1Hash(SecWebSocketKey + "258EAFA5-E914-47DA-95CA-C5AB0DC85B11"));
        }

        #endregion
        #region Open Methods

        /// <summary>
        /// Claims the opening state under the lock, so a call made while already open or opening is
        /// reported through that call's own failure callback. The rest of the work runs in DNS and
        /// socket callbacks.
        /// </summary>
        public override void Open(WebSocketOpenArgs openArgs)
        {
            lock (StateLock)
            {
                if (IsOpen)
                {
                    RaiseOpenFailure(openArgs, new WebSocketOpenFailureArgs() { Exception = new Exception("Already open."), StatusCode = WebSocketStatusCode.NoStatus });
                    return;
                }
                if (Opening)
                {
                    RaiseOpenFailure(openArgs, new WebSocketOpenFailureArgs() { Exception = new Exception("Already opening."), StatusCode = WebSocketStatusCode.NoStatus });
                    return;
                }

                Opening = true;
            }

            // Decided before connecting because DnsResolveCallback passes it to the TcpSocket it
            // creates.
            _Secure = (RequestUri.Scheme == "wss");

            // Resolution is asynchronous; openArgs travels as the state object and comes back in
            // DnsResolveCallback.
            Dns.Resolve(RequestUri.DnsSafeHost, DnsResolveCallback, openArgs);
        }

        /// <summary>
        /// Connects to the first resolved address. The socket, receive buffer, send queue and
        /// OpenArgs are all recreated here before the connection attempt, so each open starts with
        /// empty buffers.
        /// </summary>
        private void DnsResolveCallback(string[] ipAddresses, object state)
        {
            WebSocketOpenArgs openArgs = (state as WebSocketOpenArgs);

            // A null result from resolution falls back to the loopback address 127.0.0.1.
            if (ipAddresses == null)
            {
                ipAddresses = new string[1] { "127.0.0.1" };
            }

            string remoteEndPoint = ipAddresses[0];

            Log.Info(String.Format("WebSocket address resolved to {0}.", remoteEndPoint));

            // ServerName is given the host name from the URI, not the resolved address.
            Socket = new TcpSocket(false, false, Secure) { ServerName = RequestUri.DnsSafeHost };
            ReceiveBuffer = new ByteCollection();
            SendQueue = new List<WebSocketSendState>();
            OpenArgs = openArgs;

            Socket.ConnectAsync(new TcpConnectArgs(remoteEndPoint, ServerPort, null) { OnSuccess = ConnectSuccess, OnFailure = ConnectFailure });
        }

        /// <summary>
        /// A successful connection goes straight to sending the upgrade request.
        /// </summary>
        private void ConnectSuccess(TcpConnectSuccessArgs e)
        {
            HandshakeSend();
        }

        /// <summary>
        /// Clears Opening under the lock so Open can be called again, then reports the socket error
        /// with NoStatus.
        /// </summary>
        private void ConnectFailure(TcpConnectFailureArgs e)
        {
            lock (StateLock)
            {
                Opening = false;
                RaiseOpenFailure(OpenArgs, new WebSocketOpenFailureArgs()
                {
                    Exception = e.Exception,
                    StatusCode = WebSocketStatusCode.NoStatus
                });
            }
        }

        #endregion
        #region Handshake Methods

        /// <summary>
        /// Builds the upgrade request as raw text from the URI path and query, the fixed WebSocket
        /// headers and any headers the caller or the request hook added.
        /// </summary>
        private void HandshakeSend()
        {
            string resource = RequestUri.AbsolutePath + RequestUri.Query;
            string host = RequestUri.DnsSafeHost;
            // Host gets the port appended unless it is 80, so a wss connection on 443 sends
            // host:443.
            if (ServerPort != 80)
            {
                host = host + ":" + ServerPort.ToString();
            }

            WebSocketMockRequest request = new WebSocketMockRequest();
            // The mock request carries an http or https form of the URI so that caller headers and
            // the OnRequestCreated hook have a request object to work with before it is
            // serialized.
            request.SetRequestUri(new Uri(RequestUri.ToString().Replace("ws://", "http://").Replace("wss://", "https://")));
            request.Method = "GET";
            if (OpenArgs.Headers != null)
            {
                foreach (string key in OpenArgs.Headers.AllKeys)
                {
                    request.Headers[key] = OpenArgs.Headers[key];
                }
            }
            if (!String.IsNullOrEmpty(Protocol))
            {
                request.Headers["Sec-WebSocket-Protocol"] = Protocol;
            }

            // Runs after the caller's headers and the protocol header are set, so the hook sees
            // them. Whatever request.Headers holds after the hook is written out.
            if (OpenArgs.OnRequestCreated != null)
            {
                OpenArgs.OnRequestCreated(new HttpRequestCreatedArgs() { Request = request, Sender = OpenArgs.Sender });
            }

            StringBuilder additionalHeaders = new StringBuilder();
            foreach (string key in request.Headers.AllKeys)
            {
                additionalHeaders.Append(String.Format("{0}: {1}\r\n", key, request.Headers[key]));
            }

            // The fixed handshake lines come first, followed by the collected headers. The final
            // \r\n after the last header forms the blank line that ends the request; version 13 is
            // the protocol version sent.
            string requestFull = "GET " + resource + " HTTP/1.1\r\nHost: " + host + "\r\nUpgrade: websocket\r\nConnection: Upgrade\r\nSec-WebSocket-Key: " + SecWebSocketKey + "\r\nSec-WebSocket-Version: 13\r\n" + additionalHeaders.ToString() + "\r\n";
            byte[] requestBytes = Encoding.UTF8.GetBytes(requestFull);

            // HandshakeTimeout limits the write; on success the code moves on to reading the
            // response.
            Socket.SendAsync(new TcpSendArgs(requestBytes, null, OpenArgs.HandshakeTimeout) { OnSuccess = HandshakeSendSuccess, OnFailure = HandshakeSendFailure });
        }

        private void HandshakeSendSuccess(TcpSendSuccessArgs e)
        {
            HandshakeReceive();
        }

        private void HandshakeSendFailure(TcpSendFailureArgs e)
        {
            lock (StateLock)
            {
                Opening = false;
                RaiseOpenFailure(OpenArgs, new WebSocketOpenFailureArgs()
                {
                    Exception = new Exception(String.Format("Could not send handshake request. {0}", e.Exception.Message), e.Exception),
                    StatusCode = WebSocketStatusCode.NoStatus
                });
            }
        }

        /// <summary>
        /// Reads one chunk of the response. It is called again until the header terminator has
        /// arrived.
        /// </summary>
        private void HandshakeReceive()
        {
            Socket.ReceiveAsync(new TcpReceiveArgs(null, OpenArgs.HandshakeTimeout) { OnSuccess = HandshakeReceiveSuccess, OnFailure = HandshakeReceiveFailure });
        }

        /// <summary>
        /// Adds each chunk to ReceiveBuffer and looks for the blank line. Once found, only the
        /// header bytes are removed, so frame bytes that came in the same chunk stay for Listen.
        /// The status line and headers are parsed, optionally passed to OnResponseReceived, then
        /// validated. On success the socket is marked open and listening starts. Any exception ends
        /// the open attempt with a failure callback.
        /// </summary>
        private void HandshakeReceiveSuccess(TcpReceiveSuccessArgs e)
        {
            try
            {
                ReceiveBuffer.AddRange(e.Buffer);

                int indexOfEndOfResponse = IndexOf(HandshakeEndOfResponse, ReceiveBuffer.ToArray());
                if (indexOfEndOfResponse > -1)
                {
                    // For a terminator found at index 120, bytes 0 to 123 are taken and removed,
                    // 124 bytes in all.
                    byte[] responseBytes = ReceiveBuffer.GetRange(0, indexOfEndOfResponse + HandshakeEndOfResponse.Length);
                    ReceiveBuffer.RemoveRange(0, indexOfEndOfResponse + HandshakeEndOfResponse.Length);
                    string response = Encoding.UTF8.GetString(responseBytes, 0, responseBytes.Length);

                    string[] responseLines = Splitter.Split(response.TrimEnd('\r', '\n'), "\r\n");
                    NameValueCollection responseHeaders = new NameValueCollection();
                    string responseLine1 = responseLines[0];
                    if (responseLines.Length > 1)
                    {
                        for (int i = 1; i < responseLines.Length; i++)
                        {
                            string responseLine = responseLines[i];
                            // Only lines that split into exactly two parts on colons are kept; a
                            // line like "X: a:b" gives three parts and is skipped.
                            string[] responseLineParts = responseLine.Split(':');
                            if (responseLineParts.Length == 2)
                            {
                                // A later header with the same trimmed name replaces the earlier
                                // value.
                                responseHeaders[responseLineParts[0].Trim()] = responseLineParts[1].Trim();
                            }
                        }
                    }

                    if (OpenArgs.OnResponseReceived != null)
                    {
                        WebSocketMockResponse webSocketMockResponse = new WebSocketMockResponse();
                        webSocketMockResponse.SetResponseUri(RequestUri);
                        // Splitting "HTTP/1.1 101 Switching Protocols" on spaces puts 101 in part
                        // 1, which becomes the status code if it parses.
                        string[] responseLine1Parts = responseLine1.Split(' ');
                        if (responseLine1Parts.Length > 1)
                        {
                            int statusCode = 0;
                            if (ParseAssistant.TryParseIntegerValue(responseLine1Parts[1], out statusCode))
                            {
                                webSocketMockResponse.StatusCode = statusCode;
                            }
                        }
                        // Content-Type and Content-Length go to their own setters, matched in
                        // lowercase; all other headers are copied as they are.
                        foreach (string key in responseHeaders.AllKeys)
                        {
                            if (key.ToLower() == "content-type")
                            {
                                webSocketMockResponse.SetContentType(responseHeaders[key]);
                            }
                            else if (key.ToLower() == "content-length")
                            {
                                long length = 0;
                                if (ParseAssistant.TryParseLongValue(responseHeaders[key], out length))
                                {
                                    webSocketMockResponse.SetContentLength(length);
                                }
                            }
                            else
                            {
                                webSocketMockResponse.Headers[key] = responseHeaders[key];
                            }
                        }

                        OpenArgs.OnResponseReceived(new HttpResponseReceivedArgs() { Content = responseBytes, Response = webSocketMockResponse, Sender = OpenArgs.Sender });
                    }

                    // Validation happens after the response hook, so the hook also sees responses
                    // that are then rejected.
                    if (HandshakeResponseIsValid(responseLine1, responseHeaders) == false)
                    {
                        lock (StateLock)
                        {
                            Opening = false;
                            RaiseOpenFailure(OpenArgs, new WebSocketOpenFailureArgs()
                            {
                                Exception = new Exception(String.Format("Invalid handshake response ({0}).", response)),
                                StatusCode = WebSocketStatusCode.NoStatus
                            });
                        }
                        return;
                    }

                    // Marks the connection open and reports success inside the lock, then starts
                    // the first queued frame if there is one.
                    lock (StateLock)
                    {
                        _IsOpen = true;
                        Opening = false;
                        RaiseOpenSuccess(OpenArgs, new WebSocketOpenSuccessArgs());

                        if (SendQueue.Count > 0)
                        {
                            WebSocketSendState state = SendQueue[0];
                            SendNow(state.SendArgs, state.RequestBytes);
                        }
                    }

                    // Reading frames begins only after the open callback has returned.
                    Listen();
                }
                else
                {   // Response was not fully received the first time, so receive more.
                    HandshakeReceive();
                }
            }
            catch (Exception ex)
            {
                lock (StateLock)
                {
                    Opening = false;
                    RaiseOpenFailure(OpenArgs, new WebSocketOpenFailureArgs()
                    {
                        Exception = ex,
                        StatusCode = WebSocketStatusCode.NoStatus
                    });
                }
            }
        }

        /// <summary>
        /// Requires the exact status line, plus Upgrade and Connection values compared without
        /// regard to case. The accept value must match the precomputed one, also ignoring case. A
        /// protocol mismatch fails only when both the server and this instance name a protocol.
        /// </summary>
        private bool HandshakeResponseIsValid(string responseLine1, NameValueCollection responseHeaders)
        {
            if (responseLine1 != "HTTP/1.1 101 Switching Protocols")
            {
                return false;
            }

            string upgrade = responseHeaders["Upgrade"];
            string connection = responseHeaders["Connection"];
            string accept = responseHeaders["Sec-WebSocket-Accept"];
            string protocol = responseHeaders["Sec-WebSocket-Protocol"];

            if (upgrade == null || connection == null || accept == null)
            {
                return false;
            }

            if (upgrade.ToLower() != "websocket" || connection.ToLower() != "upgrade" || accept.ToLower() != SecWebSocketAccept.ToLower())
            {
                return false;
            }

            if (protocol != null && Protocol != null && protocol.ToLower() != Protocol.ToLower())
            {
                return false;
            }

            return true;
        }

        private void HandshakeReceiveFailure(TcpReceiveFailureArgs e)
        {
            try
            {
                lock (StateLock)
                {
                    Opening = false;
                    RaiseOpenFailure(OpenArgs, new WebSocketOpenFailureArgs()
                    {
                        Exception = new Exception(String.Format("Could not receive handshake response. {0}", e.Exception.Message), e.Exception),
                        StatusCode = WebSocketStatusCode.NoStatus
                    });
                }
            }
            catch (Exception ex)
            {
                AsyncException.AsyncThrow(ex, "WebSocket -> HandshakeReceive -> OnFailure");
            }
        }

        #endregion
        #region Close Methods

        /// <summary>
        /// Keeps the error for CloseComplete to report, then closes through the private overload.
        /// That keeps the given status code and reason, whereas the public Close resets them.
        /// </summary>
        private void CloseWithException(Exception ex, WebSocketStatusCode statusCode, bool initiateClose)
        {
            Exception = ex;
            Close(new WebSocketCloseArgs() { StatusCode = statusCode, Reason = ex.Message, OnComplete = CloseComplete }, initiateClose);
        }

        /// <summary>
        /// Each close started by CloseWithException ends here, and the close is turned into a
        /// stream failure callback carrying the stored error and the close status.
        /// </summary>
        private void CloseComplete(WebSocketCloseCompleteArgs e)
        {
            RaiseStreamFailure(OpenArgs, new WebSocketStreamFailureArgs()
            {
                StatusCode = e.StatusCode,
                Exception = Exception
            });
        }

        #endregion
        #region Listen Methods

        /// <summary>
        /// StreamTimeout limits each read while the connection is open.
        /// </summary>
        private void Listen()
        {
            Socket.ReceiveAsync(new TcpReceiveArgs(null, OpenArgs.StreamTimeout) { OnSuccess = ListenSuccess, OnFailure = ListenFailure });
        }

        /// <summary>
        /// Ignores data once the socket is no longer open or a close has begun. Otherwise it parses
        /// as many complete frames as the buffer holds. True means read again; false means close
        /// with the returned status, error and initiate flag.
        /// </summary>
        private void ListenSuccess(TcpReceiveSuccessArgs e)
        {
            try
            {
                if (IsOpen == false || Opening || Closing)
                {
                    return;
                }

                ReceiveBuffer.AddRange(e.Buffer);
                WebSocketStatusCode statusCode = WebSocketStatusCode.Normal;
                Exception exception = null;
                bool initiateClose = false;
                if (ProcessReceiveBuffer(out statusCode, out exception, out initiateClose))
                {
                    Listen();
                }
                else
                {
                    CloseWithException(exception, statusCode, initiateClose);
                }
            }
            catch (Exception ex)
            {
                AsyncException.AsyncThrow(ex, "WebSocket -> Listen -> OnSuccess");
            }
        }

        /// <summary>
        /// A read error while open starts a close with GoingAway and a close frame. During opening
        /// or closing, the error is ignored.
        /// </summary>
        private void ListenFailure(TcpReceiveFailureArgs e)
        {
            try
            {
                if (IsOpen == false || Opening || Closing)
                {
                    return;
                }
                CloseWithException(e.Exception, WebSocketStatusCode.GoingAway, true);
            }
            catch (Exception ex)
            {
                AsyncException.AsyncThrow(ex, "WebSocket -> Listen -> OnFailure");
            }
        }

        #endregion
        #region Receive Methods

        /// <summary>
        /// Loops while a whole frame is buffered: it reads the two header bytes, any extended
        /// length, then the payload, removes the frame from the buffer and hands it to
        /// ProcessReceiveFrame. Returns true when more bytes are needed and false on a protocol
        /// error or close, with the out values describing how to close.
        /// </summary>
        private bool ProcessReceiveBuffer(out WebSocketStatusCode statusCode, out Exception exception, out bool initiateClose)
        {
            statusCode = WebSocketStatusCode.Normal;
            exception = null;
            // Defaults to sending a close frame; only a received close frame turns this off.
            initiateClose = true;

            while (true)
            {
                // Fewer than two bytes cannot hold a frame header, so the code waits for more.
                if (ReceiveBuffer.Count < 2)
                {
                    return true;
                }

                byte octet1 = ReceiveBuffer.Get(0);
                byte octet2 = ReceiveBuffer.Get(1);

                // Octet 1
                bool isFinalFrame = ((octet1 & 0x80) == 0x80);
                // The low four bits are the opcode; for example, 0x81 gives the final flag set and
                // opcode 1, which is Text.
                byte opcode = Convert.ToByte(octet1 & 0xf);
                WebSocketFrameType frameType = GetFrameType(opcode);
                if (frameType == WebSocketFrameType.Unknown)
                {
                    statusCode = WebSocketStatusCode.InvalidType;
                    exception = new Exception(String.Format("Invalid frame type received (opcode {0}).", opcode.ToString()));
                    return false;
                }

                // Octet 2
                bool isMasked = ((octet2 & 0x80) == 0x80);
                // Frames from the server must not be masked, so a set mask bit closes with
                // ProtocolError.
                if (isMasked == true)
                {
                    statusCode = WebSocketStatusCode.ProtocolError;
                    exception = new Exception("Masked frame received from server.");
                    return false;
                }

                // Seven-bit length: 126 means a 2-byte length follows and 127 means an 8-byte
                // length follows, both in network byte order.
                long payloadLength = (octet2 & 0x7f);
                int payloadOffset = 2;
                int payloadLengthBytes = 0;

                // Extended Payload Length
                if (payloadLength == 126)
                {
                    payloadLengthBytes = 2;
                }
                else if (payloadLength == 127)
                {
                    payloadLengthBytes = 8;
                }

                // Waits until the extended length bytes have arrived; for example, octet2 0x7E
                // needs 4 buffered bytes before the length can be read.
                if (ReceiveBuffer.Count < payloadLengthBytes + 2)
                {
                    return true;
                }
                if (payloadLengthBytes > 0)
                {
                    byte[] payloadLengthData = ReceiveBuffer.GetRange(2, payloadLengthBytes);

                    if (payloadLengthBytes == 2)
                    {
                        payloadLength = BitAssistant.ToIntegerFromShortNetwork(payloadLengthData, 0);
                    }
                    else if (payloadLengthBytes == 8)
                    {
                        payloadLength = BitAssistant.ToLongNetwork(payloadLengthData, 0);
                    }

                    // With a 2-byte length the payload starts at offset 4; with an 8-byte length
                    // it starts at offset 10.
                    payloadOffset = payloadOffset + payloadLengthBytes;
                }

                // Lengths above Int32.MaxValue are rejected before conversion, because
                // Convert.ToInt32 would throw on them.
                if (payloadLength > Int32.MaxValue)
                {
                    statusCode = WebSocketStatusCode.MessageTooLarge;
                    exception = new Exception(String.Format("Maximum payload size of 2GB was exceeded (actual {0} bytes).", payloadLength.ToString()));
                    return false;
                }

                int payloadLengthFull = Convert.ToInt32(payloadLength);

                // Payload Data
                if (ReceiveBuffer.Count < payloadOffset + payloadLengthFull)
                {
                    return true;
                }

                // Example: header bytes 0x81 0x05 followed by five payload bytes take bytes 2 to 6
                // as the payload and remove seven bytes, leaving the next frame at index 0.
                byte[] payloadData = ReceiveBuffer.GetRange(payloadOffset, payloadLengthFull);
                ReceiveBuffer.RemoveRange(0, payloadOffset + payloadLengthFull);

                // Stops at a close or an error; the frame's out values become the caller's.
                if (ProcessReceiveFrame(payloadData, isFinalFrame, frameType, out statusCode, out exception, out initiateClose) == false)
                {
                    break;
                }
            }

            return false;
        }

        /// <summary>
        /// Non-final frames are stored for reassembly; a final frame completes either a
        /// single-frame message or a fragmented one. A close frame echoes a close if none was sent,
        /// decodes the status and reason, and returns false without asking for another close frame.
        /// Text and binary messages go to OnReceive, and pings are answered with a pong carrying
        /// the same payload.
        /// </summary>
        private bool ProcessReceiveFrame(byte[] payloadData, bool finalFlag, WebSocketFrameType frameType, out WebSocketStatusCode statusCode, out Exception exception, out bool initiateClose)
        {
            statusCode = WebSocketStatusCode.Normal;
            exception = null;
            initiateClose = true;

            // A non-final frame that is not a continuation starts a new fragmented message and
            // replaces any earlier partial one.
            if (finalFlag == false)
            {
                if (frameType != WebSocketFrameType.Continuation)
                {
                    FragmentedMessageBytes = new ByteCollection(payloadData);
                    FragmentedMessageType = frameType;
                }
                else
                {
                    FragmentedMessageBytes.AddRange(payloadData);
                }
                return true;
            }

            byte[] messageBytes = null;
            WebSocketFrameType messageType = WebSocketFrameType.Unknown;
            // A final continuation frame finishes the message and takes the type recorded from its
            // first frame.
            if (frameType == WebSocketFrameType.Continuation)
            {
                FragmentedMessageBytes.AddRange(payloadData);
                messageBytes = FragmentedMessageBytes.ToArray();
                messageType = FragmentedMessageType;
            }
            else
            {
                messageBytes = payloadData;
                messageType = frameType;
            }

            // Close is checked by this frame's own type, as is Ping below, not by the reassembled
            // message type.
            if (frameType == WebSocketFrameType.Close)
            {
                lock (StateLock)
                {
                    // Drops queued frames and echoes the peer's close payload if this side has not
                    // already sent a close. Closing is set only after the echo, so Send does not
                    // queue it behind the closing state.
                    SendQueue.Clear();
                    if (Closing == false)
                    {
                        try
                        {
                            this.Send(new WebSocketSendArgs() { BinaryMessage = messageBytes }, WebSocketFrameType.Close);
                        }
                        catch (Exception)
                        {
                        }
                    }
                    Closing = true;
                }
                statusCode = WebSocketStatusCode.NoStatus;
                // The first two payload bytes are the status code in network order; for example,
                // 0x03 0xE8 gives 1000. A shorter payload leaves NoStatus.
                if (messageBytes.Length >= 2)
                {
                    short sharedStatusCode = BitAssistant.ToShortNetwork(messageBytes, 0);
                    try
                    {
                        statusCode = (WebSocketStatusCode)sharedStatusCode;
                    }
                    catch (Exception)
                    {
                        statusCode = WebSocketStatusCode.NoStatus;
                    }
                }
                string reason = null;
                // Any bytes after the two status bytes are read as the UTF-8 reason.
                if (messageBytes.Length > 2)
                {
                    try
                    {
                        reason = Encoding.UTF8.GetString(messageBytes, 2, messageBytes.Length - 2);
                    }
                    catch (Exception)
                    {
                        reason = "Reason was given, but not in UTF-8 format.";
                    }
                }
                // The peer already sent a close, so initiateClose is false and only the local
                // socket is shut.
                exception = new Exception(String.Format("Connection closed ({0}).", reason));
                initiateClose = false;
                return false;
            }

            // Text and binary are chosen by the message type, so a reassembled message uses its
            // first frame's type.
            if (messageType == WebSocketFrameType.Text)
            {
                string stringMessage = null;
                try
                {
                    stringMessage = System.Text.Encoding.UTF8.GetString(messageBytes, 0, messageBytes.Length);
                }
                catch (Exception)
                {
                    statusCode = WebSocketStatusCode.InvalidData;
                    exception = new Exception("Message of type text was not in UTF-8 format.");
                    return false;
                }
                RaiseReceive(OpenArgs, new WebSocketReceiveArgs() { TextMessage = stringMessage });
            }
            else if (messageType == WebSocketFrameType.Binary)
            {
                RaiseReceive(OpenArgs, new WebSocketReceiveArgs() { BinaryMessage = messageBytes });
            }
            else if (frameType == WebSocketFrameType.Ping)
            {
                try
                {
                    // The pong echoes the ping payload; errors from sending it are ignored.
                    // Received pongs need no action and fall through.
                    Send(new WebSocketSendArgs() { BinaryMessage = messageBytes }, WebSocketFrameType.Pong);
                }
                catch (Exception)
                {
                }
            }

            // Parsing of the remaining buffer continues from here, and its result becomes this
            // frame's result.
            return ProcessReceiveBuffer(out statusCode, out exception, out initiateClose);
        }

        #endregion
        #region Send Methods

        /// <summary>
        /// Maps the four-bit opcode to a frame type. Opcodes not listed, such as 0x3, give Unknown,
        /// which the receiver treats as an error.
        /// </summary>
        private WebSocketFrameType GetFrameType(byte opcode)
        {
            if (opcode == 0x0)
            {
                return WebSocketFrameType.Continuation;
            }
            else if (opcode == 0x1)
            {
                return WebSocketFrameType.Text;
            }
            else if (opcode == 0x2)
            {
                return WebSocketFrameType.Binary;
            }
            else if (opcode == 0x8)
            {
                return WebSocketFrameType.Close;
            }
            else if (opcode == 0x9)
            {
                return WebSocketFrameType.Ping;
            }
            else if (opcode == 0xA)
            {
                return WebSocketFrameType.Pong;
            }
            else
            {
                return WebSocketFrameType.Unknown;
            }
        }

        /// <summary>
        /// Text is UTF-8 encoded into BinaryMessage and sent as a text frame. If BinaryMessage is
        /// already set it takes priority and the frame is binary. The caller's args object is
        /// changed.
        /// </summary>
        public override void Send(WebSocketSendArgs sendArgs)
        {
            if (sendArgs.TextMessage == null && sendArgs.BinaryMessage == null)
            {
                throw new Exception("textMessage and binaryMessage cannot both be null.");
            }
            if (sendArgs.BinaryMessage == null)
            {
                sendArgs.BinaryMessage = Encoding.UTF8.GetBytes(sendArgs.TextMessage);
                Send(sendArgs, WebSocketFrameType.Text);
            }
            else
            {
                Send(sendArgs, WebSocketFrameType.Binary);
            }
        }

        /// <summary>
        /// Builds one unfragmented frame: the FIN bit plus the opcode, a length byte with the mask
        /// bit set, any extended length, the four-byte mask key and the masked payload. Returns
        /// without sending when the socket is not open.
        /// </summary>
        private void Send(WebSocketSendArgs sendArgs, WebSocketFrameType frameType)
        {
            if (!IsOpen)
            {
                return;
            }

            ByteCollection requestBytes = new ByteCollection();

            WebSocketFrameType type = frameType;
            switch (type)
            {
                // Each first byte is 0x80, the FIN bit, combined with the opcode.
                case WebSocketFrameType.Continuation:   // 0x0;
                    requestBytes.Add((byte)0x80);
                    break;
                case WebSocketFrameType.Text:   // 0x1;
                    requestBytes.Add((byte)0x81);
                    break;
                case WebSocketFrameType.Binary: // 0x2;
                    requestBytes.Add((byte)0x82);
                    break;
                case WebSocketFrameType.Close:  // 0x8;
                    requestBytes.Add((byte)0x88);
                    break;
                case WebSocketFrameType.Ping:   // 0x9;
                    requestBytes.Add((byte)0x89);
                    break;
                case WebSocketFrameType.Pong:   // 0xA;
                    requestBytes.Add((byte)0x8A);
                    break;
            }

            // With no payload the length byte is 0x80: the mask bit set and a length of 0.
            if (sendArgs.BinaryMessage == null)
            {
                requestBytes.Add((byte)0x80);
            }
            else if (sendArgs.BinaryMessage.Length < 126)
            {
                // Example: a 5-byte payload gives the length byte 0x85.
                byte payloadLength = Convert.ToByte(sendArgs.BinaryMessage.Length);
                requestBytes.Add((byte)(0x80 | payloadLength));
            }
            else if (sendArgs.BinaryMessage.Length <= 65535)
            {
                // 254 is the mask bit plus 126, followed by a 2-byte length; for example, 300
                // bytes gives 254, 0x01, 0x2C.
                requestBytes.Add(254);
                byte[] length = BitAssistant.GetShortBytesFromIntegerNetwork(sendArgs.BinaryMessage.Length);
                requestBytes.AddRange(length);
            }
            else
            {
                // 255 is the mask bit plus 127, followed by an 8-byte length.
                requestBytes.Add(255);
                byte[] length = BitAssistant.GetLongBytesNetwork(sendArgs.BinaryMessage.Length);
                requestBytes.AddRange(length);
            }

            // A new random key is made for each frame. The array written into the header is the
            // same one used for the XOR below, so the peer can unmask the payload.
            byte[] maskingKey = new byte[4];
            SendingRandomizer.NextBytes(maskingKey);
            if (BitAssistant.IsLittleEndian())
            {
                BitAssistant.Reverse(maskingKey);
            }
            requestBytes.AddRange(maskingKey);

            if (sendArgs.BinaryMessage != null)
            {
                byte[] maskedMessage = new byte[sendArgs.BinaryMessage.Length];
                for (int i = 0; i < sendArgs.BinaryMessage.Length; i++)
                {
                    // Payload byte i is XORed with key byte i mod 4; for example, byte 5 uses key
                    // byte 1.
                    int j = (i % 4);
                    maskedMessage[i] = Convert.ToByte(sendArgs.BinaryMessage[i] ^ maskingKey[j]);
                }
                requestBytes.AddRange(maskedMessage);
            }

            // Under the lock, a frame is queued if the socket is not open, opening or closing, or
            // if another write is in flight. Otherwise this call takes the Sending flag and writes
            // the frame itself.
            lock (StateLock)
            {
                if (IsOpen == false || Opening || Closing)
                {
                    SendQueue.Add(new WebSocketSendState() { SendArgs = sendArgs, RequestBytes = requestBytes.ToArray() });
                    return;
                }

                if (Sending)
                {
                    SendQueue.Add(new WebSocketSendState() { SendArgs = sendArgs, RequestBytes = requestBytes.ToArray() });
                    return;
                }

                Sending = true;
            }

            // Written outside the lock; completion continues in SendNowSuccess.
            SendNow(sendArgs, requestBytes.ToArray());
        }

        /// <summary>
        /// Uses the caller's per-message timeout for the write.
        /// </summary>
        private void SendNow(WebSocketSendArgs sendArgs, byte[] requestBytes)
        {
            Socket.SendAsync(new TcpSendArgs(requestBytes, null, sendArgs.Timeout) { OnSuccess = SendNowSuccess, OnFailure = SendNowFailure });
        }

        /// <summary>
        /// Removes and writes the next queued frame, or clears Sending when the queue is empty, so
        /// queued frames go out in order.
        /// </summary>
        private void SendNowSuccess(TcpSendSuccessArgs e)
        {
            lock (StateLock)
            {
                if (SendQueue.Count > 0)
                {
                    WebSocketSendState state = SendQueue[0];
                    SendQueue.RemoveAt(0);
                    SendNow(state.SendArgs, state.RequestBytes);
                }
                else
                {
                    Sending = false;
                }
            }
        }

        /// <summary>
        /// A failed write starts a close with GoingAway and a close frame.
        /// </summary>
        private void SendNowFailure(TcpSendFailureArgs e)
        {
            CloseWithException(e.Exception, WebSocketStatusCode.GoingAway, true);
        }

        #endregion
        #region Misc. Methods

        /// <summary>
        /// Logs and swallows any exception from closing.
        /// </summary>
        public override void Close()
        {
            try
            {
                Close(new WebSocketCloseArgs());
            }
            catch (Exception ex)
            {
                Log.Error("Could not close WebSocket.", ex);
            }
        }

        /// <summary>
        /// Closes with Normal and no reason, overwriting whatever the caller set, and sends a close
        /// frame first.
        /// </summary>
        public override void Close(WebSocketCloseArgs closeArgs)
        {
            closeArgs.StatusCode = WebSocketStatusCode.Normal;
            closeArgs.Reason = null;
            Close(closeArgs, true);
        }

        /// <summary>
        /// With initiate true, it sends a close frame holding the status code and the UTF-8 reason,
        /// marks Closing, then runs the local close. With initiate false, it closes the socket,
        /// clears the flags and reports completion. A close made while not open, or during opening
        /// or closing, returns without doing anything.
        /// </summary>
        private void Close(WebSocketCloseArgs closeArgs, bool initiate)
        {
            if (initiate == true)
            {
                lock (StateLock)
                {
                    if (IsOpen == false || Opening || Closing)
                    {
                        return;
                    }
                    // Pending queued frames are discarded before the close frame is built.
                    SendQueue.Clear();
                    ByteCollection requestBytes = new ByteCollection();
                    // The status code is written as two bytes in network order, followed by the
                    // optional reason.
                    byte[] statusCodeBytes = BitAssistant.GetShortBytesNetwork(Convert.ToInt16(closeArgs.StatusCode));
                    requestBytes.AddRange(statusCodeBytes);
                    if (closeArgs.Reason != null)
                    {
                        requestBytes.AddRange(Encoding.UTF8.GetBytes(closeArgs.Reason));
                    }

                    this.Send(new WebSocketSendArgs() { BinaryMessage = requestBytes.ToArray() }, WebSocketFrameType.Close);
                    Closing = true;
                    // The socket is closed right after the close frame is handed to Send, without
                    // waiting for the peer's reply.
                    Close(closeArgs, false);
                }
            }
            else
            {
                lock (StateLock)
                {
                    if (IsOpen == false)
                    {
                        return;
                    }

                    // Closing is reset along with the open flag, so the object is back to a
                    // not-open state.
                    Socket.Close();
                    Closing = false;
                    _IsOpen = false;
                }

                RaiseCloseComplete(closeArgs, new WebSocketCloseCompleteArgs() {
                    StatusCode = closeArgs.StatusCode,
                    Reason = closeArgs.Reason
                });
            }
        }

        /// <summary>
        /// Returns the start of the first match of pattern in data, or -1. It tracks a single
        /// partial match and resets to pattern position 0 on a mismatch. For \r\n\r\n at bytes 10
        /// to 13 it returns 10.
        /// </summary>
        private int IndexOf(byte[] pattern, byte[] data)
        {
            int startingIndex = -1;
            int currentIndex = 0;
            int patternIndex = 0;
            for (currentIndex = 0; currentIndex < data.Length; currentIndex++)
            {
                byte b = data[currentIndex];
                byte expected = pattern[patternIndex];

                if (b == expected)
                {
                    if (patternIndex == 0)
                    {
                        startingIndex = currentIndex;
                    }
                    if (patternIndex == pattern.Length - 1)
                    {
                        return startingIndex;
                    }
                    patternIndex++;
                }
                else
                {
                    patternIndex = 0;
                }
            }

            return -1;
        }

        #endregion
        #region Raise Methods

        /// <summary>
        /// Each Raise method does nothing when the arguments or the callback are null. Otherwise it
        /// sets the back-reference to the open or close arguments before calling the callback.
        /// </summary>
        private void RaiseOpenSuccess(WebSocketOpenArgs openArgs, WebSocketOpenSuccessArgs args)
        {
            if (openArgs != null && openArgs.OnSuccess != null)
            {
                args.OpenArgs = openArgs;
                openArgs.OnSuccess(args);
            }
        }

        private void RaiseOpenFailure(WebSocketOpenArgs openArgs, WebSocketOpenFailureArgs args)
        {
            if (openArgs != null && openArgs.OnFailure != null)
            {
                args.OpenArgs = openArgs;
                openArgs.OnFailure(args);
            }
        }

        private void RaiseStreamFailure(WebSocketOpenArgs openArgs, WebSocketStreamFailureArgs args)
        {
            if (openArgs != null && openArgs.OnStreamFailure != null)
            {
                args.OpenArgs = openArgs;
                openArgs.OnStreamFailure(args);
            }
        }

        private void RaiseReceive(WebSocketOpenArgs openArgs, WebSocketReceiveArgs args)
        {
            if (openArgs != null && openArgs.OnReceive != null)
            {
                args.OpenArgs = openArgs;
                openArgs.OnReceive(args);
            }
        }

        private void RaiseCloseComplete(WebSocketCloseArgs closeArgs, WebSocketCloseCompleteArgs args)
        {
            if (closeArgs != null && closeArgs.OnComplete != null)
            {
                args.CloseArgs = closeArgs;
                closeArgs.OnComplete(args);
            }
        }

        #endregion
    }

    #endregion
}
