/*
 * Gives subclasses protected helpers that pass web socket outcomes to the callbacks stored on the
 * open and close argument objects. Each helper does nothing when the argument object or its
 * callback is null. Otherwise it builds a new event-args object that carries the original
 * arguments back along with the status code, exception, reason or message. Only stream failures
 * are also logged, whether or not a handler is attached.
 */
using System;
using System.IO;
using System.Net.Sockets;
using System.Runtime.InteropServices;
using System.Security.Cryptography;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Base web socket.
    /// </summary>
    [ComVisible(true)]
    public class WebSocketBase
    {
        private static ILog _log = Log.GetLogger(typeof(WebSocketBase));

        /// <summary>
        /// Raises an open success.
        /// </summary>
        protected void RaiseOpenSuccess(WebSocketOpenArgs openArgs)
        {
            // If openArgs or OnSuccess is missing, the notification is dropped without any log.
            if (openArgs != null && openArgs.OnSuccess != null)
            {
                openArgs.OnSuccess(new WebSocketOpenSuccessArgs()
                {
                    OpenArgs = openArgs
                });
            }
        }

        /// <summary>
        /// Raises an open failure.
        /// </summary>
        protected void RaiseOpenFailure(WebSocketOpenArgs openArgs, WebSocketStatusCode statusCode, Exception exception)
        {
            if (openArgs != null && openArgs.OnFailure != null)
            {
                openArgs.OnFailure(new WebSocketOpenFailureArgs()
                {
                    OpenArgs = openArgs,
                    StatusCode = statusCode,
                    Exception = exception
                });
            }
        }

        /// <summary>
        /// Raises a stream failure.
        /// </summary>
        protected void RaiseStreamFailure(WebSocketOpenArgs openArgs, WebSocketStatusCode statusCode, Exception exception)
        {
            // Logged before the handler check, so stream failures are recorded even when no
            // OnStreamFailure handler exists.
            _log.Error("Websocket Stream failure.", exception);

            if (openArgs != null && openArgs.OnStreamFailure != null)
            {
                openArgs.OnStreamFailure(new WebSocketStreamFailureArgs()
                {
                    OpenArgs = openArgs,
                    StatusCode = statusCode,
                    Exception = exception
                });
            }
        }

        /// <summary>
        /// Raises a receive.
        /// </summary>
        protected void RaiseReceive(WebSocketOpenArgs openArgs, string textMessage, byte[] binaryMessage)
        {
            // Both the text and the binary message are passed on as given; this helper does not
            // check which one is set.
            if (openArgs != null && openArgs.OnReceive != null)
            {
                openArgs.OnReceive(new WebSocketReceiveArgs()
                {
                    OpenArgs = openArgs,
                    TextMessage = textMessage,
                    BinaryMessage = binaryMessage
                });
            }
        }

        /// <summary>
        /// Raises a close complete.
        /// </summary>
        protected void RaiseCloseComplete(WebSocketCloseArgs closeArgs, WebSocketStatusCode statusCode, string reason)
        {
            // If closeArgs or OnComplete is null, the close notification is dropped.
            if (closeArgs != null && closeArgs.OnComplete != null)
            {
                closeArgs.OnComplete(new WebSocketCloseCompleteArgs()
                {
                    CloseArgs = closeArgs,
                    StatusCode = statusCode,
                    Reason = reason
                });
            }
        }
    }
}
