using System;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Represents a secure or insecure stream socket.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public abstract class StreamSocket : ManagedSocket
    {
        private static ILog _log = Log.GetLogger(typeof(StreamSocket));

        /// <summary>
        /// Determines whether or not the connection should be secure.
        /// </summary>
        public abstract bool Secure { get; }

        /// <summary>
        /// Determines whether or not the socket is a server socket.
        /// </summary>
        public abstract bool Server { get; }

        /// <summary>
        /// The remote port.
        /// </summary>
        public abstract int RemotePort { get; }

        /// <summary>
        /// The remote IP address.
        /// </summary>
        public abstract string RemoteIPAddress { get; }

        /// <summary>
        /// The remote hostname.
        /// </summary>
        public abstract string RemoteHostname { get; }

        /// <summary>
        /// Connects the socket asynchronously.
        /// </summary>
        /// <param name="hostname">The hostname.</param>
        /// <param name="ipAddress">The IP address.</param>
        /// <param name="port">The port.</param>
        /// <param name="timeout">The timeout.</param>
        /// <param name="onSuccess">The on-success callback.</param>
        /// <param name="onFailure">The on-failure callback.</param>
        public abstract void ConnectAsync(string hostname, string ipAddress, int port, int timeout, Action0 onSuccess, Action2<Exception, bool> onFailure);

        /// <summary>
        /// Sends the specified buffer.
        /// </summary>
        /// <param name="buffer">The buffer.</param>
        /// <returns><c>true</c> if send accepted, <c>false</c> otherwise.</returns>
        public abstract bool Send(DataBuffer buffer);

        /// <summary>
        /// Sends the specified buffer asynchronously.
        /// </summary>
        /// <param name="buffer">The buffer.</param>
        /// <param name="timeout">The send timeout.</param>
        /// <param name="onSuccess">The on-success callback.</param>
        /// <param name="onFailure">The on-failure callback.</param>
        public abstract void SendAsync(DataBuffer buffer, int timeout, Action0 onSuccess, Action2<Exception, bool> onFailure);

        /// <summary>
        /// Gets or sets the on-receive-success callback.
        /// </summary>
        public Action1<DataBuffer> OnReceiveSuccess { get; set; }

        /// <summary>
        /// Gets or sets the on-receive-failure callback.
        /// </summary>
        public Action2<Exception, bool> OnReceiveFailure { get; set; }

        /// <summary>
        /// Begins receiving asynchronously.
        /// </summary>
        /// <param name="timeout">The receive timeout.</param>
        public abstract void ReceiveAsync(int timeout);

        /// <summary>
        /// Accepts a stream asynchronously.
        /// </summary>
        /// <param name="onSuccess">The on-success callback.</param>
        /// <param name="onFailure">The on-failure callback.</param>
        /// <param name="onSocket">The on-socket callback.</param>
        public abstract void AcceptAsync(Action0 onSuccess, Action1<Exception> onFailure, Action1<StreamSocket> onSocket);

        /// <summary>
        /// Raises the accept success.
        /// </summary>
        /// <param name="callback">The callback.</param>
        protected void RaiseAcceptSuccess(Action0 callback)
        {
            // All the Raise helpers below share one pattern. A null callback is skipped, and an
            // exception thrown by the user callback is logged and swallowed, so it cannot unwind
            // into the socket's I/O path. The callback's own failure is never passed on to the
            // caller.
            try
            {
                if (callback != null)
                {
                    callback();
                }
            }
            catch (Exception ex)
            {
                _log.Error("An unexpected exception was thrown while raising accept success.", ex);
            }
        }

        /// <summary>
        /// Raises the accept failure.
        /// </summary>
        /// <param name="callback">The callback.</param>
        /// <param name="exception">The exception.</param>
        protected void RaiseAcceptFailure(Action1<Exception> callback, Exception exception)
        {
            try
            {
                if (callback != null)
                {
                    callback(exception);
                }
            }
            catch (Exception ex)
            {
                // A throwing failure handler is only logged. The original exception has already
                // been handed to the callback at that point.
                _log.Error("An unexpected exception was thrown while raising accept failure.", ex);
            }
        }

        /// <summary>
        /// Raises the accept socket.
        /// </summary>
        /// <param name="callback">The callback.</param>
        /// <param name="socket">The socket.</param>
        protected void RaiseAcceptSocket(Action1<StreamSocket> callback, StreamSocket socket)
        {
            try
            {
                if (callback != null)
                {
                    // The accepted socket goes to the callback. If the callback throws, the socket
                    // is not closed here.
                    callback(socket);
                }
            }
            catch (Exception ex)
            {
                _log.Error("An unexpected exception was thrown while raising accept socket.", ex);
            }
        }

        /// <summary>
        /// Raises the connect success.
        /// </summary>
        /// <param name="callback">The callback.</param>
        protected void RaiseConnectSuccess(Action0 callback)
        {
            try
            {
                if (callback != null)
                {
                    callback();
                }
            }
            catch (Exception ex)
            {
                _log.Error("An unexpected exception was thrown while raising connect success.", ex);
            }
        }

        /// <summary>
        /// Raises the connect failure.
        /// </summary>
        /// <param name="callback">The callback.</param>
        /// <param name="exception">The exception.</param>
        /// <param name="timedOut">Whether or not the socket timed out.</param>
        protected void RaiseConnectFailure(Action2<Exception, bool> callback, Exception exception, bool timedOut)
        {
            try
            {
                if (callback != null)
                {
                    // The timedOut flag lets the callback tell a timeout apart from other connect
                    // errors. It is passed through unchanged.
                    callback(exception, timedOut);
                }
            }
            catch (Exception ex)
            {
                _log.Error("An unexpected exception was thrown while raising connect failure.", ex);
            }
        }

        /// <summary>
        /// Raises the send success.
        /// </summary>
        /// <param name="callback">The callback.</param>
        protected void RaiseSendSuccess(Action0 callback)
        {
            try
            {
                if (callback != null)
                {
                    callback();
                }
            }
            catch (Exception ex)
            {
                _log.Error("An unexpected exception was thrown while raising send success.", ex);
            }
        }

        /// <summary>
        /// Raises the send failure.
        /// </summary>
        /// <param name="callback">The callback.</param>
        /// <param name="exception">The exception.</param>
        /// <param name="timedOut">Whether or not the socket timed out.</param>
        protected void RaiseSendFailure(Action2<Exception, bool> callback, Exception exception, bool timedOut)
        {
            try
            {
                if (callback != null)
                {
                    callback(exception, timedOut);
                }
            }
            catch (Exception ex)
            {
                _log.Error("An unexpected exception was thrown while raising send failure.", ex);
            }
        }

        /// <summary>
        /// Raises the receive success.
        /// </summary>
        /// <param name="callback">The callback.</param>
        /// <param name="buffer">The buffer.</param>
        protected void RaiseReceiveSuccess(Action1<DataBuffer> callback, DataBuffer buffer)
        {
            try
            {
                if (callback != null)
                {
                    // An exception from the receive handler is logged, but it does not stop or
                    // fail the socket. Only the log entry records it.
                    callback(buffer);
                }
            }
            catch (Exception ex)
            {
                _log.Error("An unexpected exception was thrown while raising receive success.", ex);
            }
        }

        /// <summary>
        /// Raises the receive failure.
        /// </summary>
        /// <param name="callback">The callback.</param>
        /// <param name="exception">The exception.</param>
        /// <param name="timedOut">Whether or not the socket timed out.</param>
        protected void RaiseReceiveFailure(Action2<Exception, bool> callback, Exception exception, bool timedOut)
        {
            try
            {
                if (callback != null)
                {
                    callback(exception, timedOut);
                }
            }
            catch (Exception ex)
            {
                _log.Error("An unexpected exception was thrown while raising receive failure.", ex);
            }
        }
    }
}
