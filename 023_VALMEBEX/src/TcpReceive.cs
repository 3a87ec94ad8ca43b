using System;
using System.Net.Sockets;
using System.Threading;

namespace VALMEBEX
{
    [System.Runtime.InteropServices.ComVisible(true)]
    public class TcpReceiveArgs : Dynamic
    {
        /// <summary>
        /// Milliseconds; zero or negative means no timeout, as WillTimeout shows.
        /// </summary>
        public int Timeout { get; set; }
        public object State { get; set; }
        public bool WillTimeout { get { return Timeout > 0; } }
        public SingleAction<TcpReceiveSuccessArgs> OnSuccess { get; set; }
        public SingleAction<TcpReceiveFailureArgs> OnFailure { get; set; }
        public SingleAction<TcpReceiveCompleteArgs> OnComplete { get; set; }

        /// <summary>
        /// State is an object that will be passed directly through the receive process 
        /// to the success, failure, and complete situations.
        /// Timeout is an integer measured in milliseconds. If a timeout is specified then the "Failure" 
        /// situation will be executed if no packet was received within the timeout period, in time for 
        /// the next TCP pulse. That is, a 100ms pulse loop would wait for the receipt of a message with 
        /// the specified timeout period, then check on the connection socket if nothing came - and 
        /// therefore a timeout would be detected within 100ms of the timeout being registered.
        /// </summary>
        /// <param name="state"></param>
        /// <param name="timeout"></param>
        public TcpReceiveArgs(object state)
            : this(state, 0)
        {
        }
        /// <summary>
        /// For example, a timeout of 2000 with a 100ms pulse loop reports failure somewhere between
        /// 2000 and about 2100ms.
        /// </summary>
        public TcpReceiveArgs(object state, int timeout)
        {
            State = state;
            Timeout = timeout;
        }
    }

    [System.Runtime.InteropServices.ComVisible(true)]
    public class TcpReceiveSuccessArgs : TcpOutputArgs
    {
        public int Timeout { get; set; }
        public byte[] Buffer { get; set; }
    }

    [System.Runtime.InteropServices.ComVisible(true)]
    public class TcpReceiveFailureArgs : TcpOutputArgs
    {
        public int Timeout { get; set; }
        public Exception Exception { get; set; }
        /// <summary>
        /// True when failure came from the timeout rather than an error; Exception may then carry
        /// no socket error.
        /// </summary>
        public bool TimedOut { get; set; }
    }

    [System.Runtime.InteropServices.ComVisible(true)]
    public class TcpReceiveCompleteArgs : TcpOutputArgs
    {
        public int Timeout { get; set; }
    }
}
