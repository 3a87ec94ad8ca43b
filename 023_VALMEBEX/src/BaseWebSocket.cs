using System.Runtime.InteropServices;

namespace VALMEBEX {
    /// <summary>
    /// The operations every web socket offers: open, send, close and its state.
    /// </summary>
    [ComVisible(true)]
    public abstract class BaseWebSocket {
        /// <summary>
        /// Gets the number of bytes queued and not yet sent.
        /// </summary>
        public abstract int BufferedAmount { get; }

        public abstract bool IsOpen { get; }

        /// <summary>
        /// Gets whether the connection is over TLS.
        /// </summary>
        public abstract bool Secure { get; }

        public abstract void Open(WebSocketOpenArgs openArgs);

        public abstract void Send(WebSocketSendArgs sendArgs);

        public abstract void Close();

        public abstract void Close(WebSocketCloseArgs closeArgs);
    }

    /// <summary>
    /// A one-shot timer that can be started and stopped.
    /// </summary>
    [ComVisible(true)]
    public abstract class BaseTimeoutTimer {
        public abstract void Start(int timeout);

        public abstract bool Stop();
    }
}
