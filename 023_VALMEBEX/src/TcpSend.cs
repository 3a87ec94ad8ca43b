using System;
using System.Net.Sockets;
using System.Threading;

namespace VALMEBEX
{
    /// <summary>
    /// Input for a TCP send; Buffer is required, and Timeout works as for receive, with zero
    /// meaning wait indefinitely.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class TcpSendArgs : Dynamic
    {
        public byte[] Buffer { get; set; }
        public int Timeout { get; set; }
        public object State { get; set; }
        public bool WillTimeout { get { return Timeout > 0; } }
        public SingleAction<TcpSendSuccessArgs> OnSuccess { get; set; }
        public SingleAction<TcpSendFailureArgs> OnFailure { get; set; }
        public SingleAction<TcpSendCompleteArgs> OnComplete { get; set; }

        /// <summary>
        /// Buffer is the message that will be sent to the other endpoint.
        /// Timeout is an integer measured in milliseconds. If a timeout is specified then the "Failure" 
        /// situation will be executed if no packet was received within the timeout period, in time for 
        /// the next TCP pulse. That is, a 100ms pulse loop would wait for a confirmation of receipt with 
        /// the specified timeout period, then check on the send - and therefore a timeout would be 
        /// detected within 100ms of the timeout being registered.
        /// State is an object that will be passed directly through the send process 
        /// to the success, failure, and complete situations.
        /// </summary>
        /// <param name="state"></param>
        /// <param name="timeout"></param>
        public TcpSendArgs(byte[] buffer, object state)
            : this(buffer, state, 0)
        {
        }
        /// <summary>
        /// Only buffer is checked for null; a negative timeout is accepted and simply disables the
        /// timeout.
        /// </summary>
        public TcpSendArgs(byte[] buffer, object state, int timeout)
        {
            if (buffer == null) throw new Exception("buffer cannot be null.");
            Buffer = buffer;
            State = state;
            Timeout = timeout;
        }
    }

    [System.Runtime.InteropServices.ComVisible(true)]
    public class TcpSendSuccessArgs : TcpOutputArgs
    {
        public byte[] Buffer { get; set; }
        public int Timeout { get; set; }
    }

    [System.Runtime.InteropServices.ComVisible(true)]
    public class TcpSendFailureArgs : TcpOutputArgs
    {
        public byte[] Buffer { get; set; }
        public int Timeout { get; set; }
        public Exception Exception { get; set; }
        /// <summary>
        /// Distinguishes an expired wait from a send error so callbacks can choose whether to
        /// retry.
        /// </summary>
        public bool TimedOut { get; set; }
    }

    [System.Runtime.InteropServices.ComVisible(true)]
    public class TcpSendCompleteArgs : TcpOutputArgs
    {
        public byte[] Buffer { get; set; }
        public int Timeout { get; set; }
    }
}
