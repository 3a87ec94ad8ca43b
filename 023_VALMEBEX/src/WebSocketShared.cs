using System;
using System.Collections.Specialized;

namespace VALMEBEX
{
    /// <summary>
    /// Command passed to a Web Socket to close the connection
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class WebSocketCloseArgs : Dynamic
    {
        /// <summary>
        /// Received on complete for Web Socket close
        /// </summary>
        public SingleAction<WebSocketCloseCompleteArgs> OnComplete { get; set; }

        /// <summary>
        /// Close status code to pass to server
        /// </summary>
        public WebSocketStatusCode StatusCode { get; set; }

        /// <summary>
        /// Reason to pass to server
        /// </summary>
        public string Reason { get; set; }

        /// <summary>
        /// Constructor which initializes the status code to normal and the reason to empty.
        /// </summary>
        public WebSocketCloseArgs()
        {
            // Defaults to a normal close with an empty reason, so a close sent without setting
            // either is a clean shutdown.
            StatusCode = WebSocketStatusCode.Normal; // RFC 6455 section 7.4.a This is the Web Socket default
            Reason = String.Empty;
        }
    }

    /// <summary>
    /// Response to a Web Socket close request
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class WebSocketCloseCompleteArgs : Dynamic
    {
        /// <summary>
        /// Original arguments to close
        /// </summary>
        public WebSocketCloseArgs CloseArgs { get; set; }

        /// <summary>
        /// Close status code received from server
        /// </summary>
        public WebSocketStatusCode StatusCode { get; set; }

        /// <summary>
        /// Reason received from server
        /// </summary>
        public string Reason { get; set; }
    }

    /// <summary>
    /// Parameters to opening a Web Socket
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class WebSocketOpenArgs : Dynamic
    {
        /// <summary>
        /// Headers to use when requesting the Web Socket upgrade over HTTP. Use to pass cookies for authentication.
        /// </summary>
        public NameValueCollection Headers { get; set; }

        /// <summary>
        /// Received when the Web Socket is successfully opened
        /// </summary>
        public SingleAction<WebSocketOpenSuccessArgs> OnSuccess { get; set; }

        /// <summary>
        /// Received when the Web Socket is not opened due to an error
        /// </summary>
        public SingleAction<WebSocketOpenFailureArgs> OnFailure { get; set; }

        /// <summary>
        /// Received when a Web Socket stream is lost due to an error
        /// </summary>
        public SingleAction<WebSocketStreamFailureArgs> OnStreamFailure { get; set; }

        /// <summary>
        /// Received when the Http request is sent to the web server
        /// </summary>
        public SingleAction<HttpRequestCreatedArgs> OnRequestCreated { get; set; }

        /// <summary>
        /// Received after the web server has responded to the upgrade request.
        /// </summary>
        public SingleAction<HttpResponseReceivedArgs> OnResponseReceived { get; set; }

        /// <summary>
        /// Received when the client receives a message from the server
        /// </summary>
        public SingleAction<WebSocketReceiveArgs> OnReceive { get; set; }

        /// <summary>
        /// The Web Socket uses the HTTP stack to transmit the upgrade request, this is how long to wait for that response. 
        /// In milliseconds. The default is 15000.
        /// </summary>
        public int HandshakeTimeout { get; set; }

        /// <summary>
        /// The Web Socket uses the Tcp stack after the upgrade request has completed, 
        /// this is how long to wait for the reads and writes to complete. In milliseconds. The default is 40000.
        /// </summary>
        public int StreamTimeout { get; set; }

        /// <summary>
        /// Object to pass to all callbacks
        /// </summary>
        public object Sender { get; set; }

        /// <summary>
        /// Constructor to set timeout defaults
        /// </summary>
        public WebSocketOpenArgs()
        {
            // The handshake wait of 15 seconds and the stream wait of 40 seconds are separate; the
            // longer stream value allows for slow reads and writes once the upgrade has finished.
            HandshakeTimeout = 15000;
            StreamTimeout = 40000;
        }
    }

    /// <summary>
    /// Response to an open Web Socket complete
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class WebSocketOpenFailureArgs : Dynamic
    {
        /// <summary>
        /// Original arguments to open
        /// </summary>
        public WebSocketOpenArgs OpenArgs { get; set; }

        /// <summary>
        /// On failure, the exception will give additional texture to the error, but will not always be present.
        /// </summary>
        public Exception Exception { get; set; }

        /// <summary>
        /// On failure, the status code will give a general reason for the failure.
        /// </summary>
        public WebSocketStatusCode StatusCode { get; set; }
    }

    /// <summary>
    /// Response to an open Web Socket successful
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class WebSocketOpenSuccessArgs : Dynamic
    {
        /// <summary>
        /// Original arguments to open
        /// </summary>
        public WebSocketOpenArgs OpenArgs { get; set; }
    }

    /// <summary>
    /// Response to an open Web Socket receiving a message
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class WebSocketReceiveArgs : Dynamic
    {
        /// <summary>
        /// Original arguments to open
        /// </summary>
        public WebSocketOpenArgs OpenArgs { get; set; }

        /// <summary>
        /// At most, one of the following will carry data
        /// </summary>
        public string TextMessage { get; set; }
        /// <summary>
        /// At most, one of the following will carry data
        /// </summary>
        public byte[] BinaryMessage { get; set; }

        /// <summary>
        /// Tells you whether the received data was UTF-8 or not. TextMessage will always be null if this is false.
        /// </summary>
        public bool IsText { get { return TextMessage != null; } }
    }

    /// <summary>
    /// Command sent to Web Socket to send data
    /// 
    /// At most, one of the Message fields may be populated
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class WebSocketSendArgs : Dynamic
    {
        /// <summary>
        /// Populate to send a utf-8 string
        /// </summary>
        public string TextMessage { get; set; }
        /// <summary>
        /// Populate to send raw bytes
        /// </summary>
        public byte[] BinaryMessage { get; set; }

        /// <summary>
        /// How long to wait for data transfer to complete
        /// </summary>
        public int Timeout { get; set; }

        /// <summary>
        /// A non-null TextMessage makes this a text send even if BinaryMessage is also set, so an
        /// empty string still counts as text.
        /// </summary>
        internal bool IsText { get { return TextMessage != null; } }

        /// <summary>
        /// Constructor which changes the WebSocket's timeout to a 15 second default
        /// </summary>
        public WebSocketSendArgs()
        {
            // Each send waits 15 seconds by default, independent of the StreamTimeout on the open
            // arguments.
            Timeout = 15000;
        }
    }

    /// <summary>
    /// Response to an open Web Socket stream failure
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class WebSocketStreamFailureArgs : Dynamic
    {
        /// <summary>
        /// Original arguments to open
        /// </summary>
        public WebSocketOpenArgs OpenArgs { get; set; }

        /// <summary>
        /// On failure, the exception will give additional texture to the error, but will not always be present.
        /// </summary>
        public Exception Exception { get; set; }

        /// <summary>
        /// On failure, the status code will give a general reason for the failure.
        /// </summary>
        public WebSocketStatusCode StatusCode { get; set; }
    }
}
