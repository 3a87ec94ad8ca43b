using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// IceLink datagram socket abstract base class.
	/// </summary>
	[ComVisible(true)]
	public abstract class DatagramSocket : ManagedSocket
	{
        /// <summary>
        /// Maximum number of queued packets.
        /// </summary>
        public abstract int MaxQueuedPackets
        {
            get;
            set;
        }

        /// <summary>
        /// Send a buffer.
        /// </summary>
        /// <param name="buffer">Buffer.</param>
        /// <param name="ipAddress">Receiver IP address.</param>
        /// <param name="port">Receiver port.</param>
        /// <returns></returns>
        public abstract Error Send(DataBuffer buffer, string ipAddress, int port);

        /// <summary>
        /// Receive a buffer.
        /// </summary>
        /// <param name="onSuccess">Success callback.</param>
        /// <param name="onFailure">Failure callback.</param>
        public abstract void ReceiveAsync(Action3<DataBuffer, string, int> onSuccess, Action1<Exception> onFailure);

        /// <summary>
        /// One logger shared by every socket instance and subclass, so entries are tagged with
        /// DatagramSocket rather than the concrete type.
        /// </summary>
        private static ILog _log = Log.GetLogger(typeof(DatagramSocket));

        /// <summary>
        /// Raise a receive success event. Catch any managezd exceptions.
        /// </summary>
        protected void RaiseReceiveSuccess(Action3<DataBuffer, string, int> callback, DataBuffer buffer, string ipAddress, int port)
        {
            // Exceptions thrown by the caller's handler are logged and swallowed here, never
            // passed back to the code that raised the event.
            try
            {
                // A null callback is skipped, so callers may pass no handler.
                if (callback != null)
                {
                    callback(buffer, ipAddress, port);
                }
            }
            catch (Exception ex)
            {
                _log.Error("An unexpected exception was thrown while raising receive success.", ex);
            }
        }

        /// <summary>
        /// Raise a receive failure event. Catch any managed exceptions.
        /// </summary>
        protected void RaiseReceiveFailure(Action1<Exception> callback, Exception exception)
        {
            // Same rule as for success: a missing or throwing handler never lets an exception out
            // of this method.
            try
            {
                if (callback != null)
                {
                    callback(exception);
                }
            }
            catch (Exception ex)
            {
                _log.Error("An unexpected exception was thrown while raising receive failure.", ex);
            }
        }
    }
}
