using System;
using System.Net;
using System.Net.Sockets;
using System.Threading;

namespace VALMEBEX
{
    /// <summary>
    /// Completion result, passed the same Timeout that the connect was started with.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class TcpConnectCompleteArgs : TcpOutputArgs
    {
        public int Timeout { get; set; }
    }

    [System.Runtime.InteropServices.ComVisible(true)]
    public class TcpConnectFailureArgs : TcpOutputArgs
    {
        public int Timeout { get; set; }
        public Exception Exception { get; set; }
        public bool TimedOut { get; set; }
    }

    [System.Runtime.InteropServices.ComVisible(true)]
    public class TcpConnectSuccessArgs : TcpOutputArgs
    {
        public int Timeout { get; set; }
    }

    /// <summary>
    /// Input for a TCP connect; neither address nor port is validated, so bad values show up only
    /// when the connect is attempted.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class TcpConnectArgs : Dynamic
    {
        public string IPAddress { get; set; }
        public int Port { get; set; }
        public int Timeout { get; set; }
        public object State { get; set; }
        /// <summary>
        /// True only for a positive Timeout; the default constructor passes 0, so connects made
        /// through it never time out.
        /// </summary>
        public bool WillTimeout { get { return Timeout > 0; } }
        public SingleAction<TcpConnectSuccessArgs> OnSuccess { get; set; }
        public SingleAction<TcpConnectFailureArgs> OnFailure { get; set; }
        public SingleAction<TcpConnectCompleteArgs> OnComplete { get; set; }

        /// <summary>
        /// The IPAddress and Port are the details that will be used for the connection.
        /// State is an object that will be passed directly through the connection process 
        /// to the success, failure, and complete situations.
        /// Timeout is an integer measured in milliseconds. If a timeout is specified then the "Failure" 
        /// situation will be executed if no packet was received within the timeout period, in time for 
        /// the next TCP pulse. That is, a 100ms pulse loop would wait for a confirmation of connection with 
        /// the specified timeout period, then check on the connection - and therefore a timeout would be 
        /// detected within 100ms of the timeout being registered.
        /// </summary>
        /// <param name="state"></param>
        /// <param name="timeout"></param>
        public TcpConnectArgs(string ipAddress, int port, object state)
            : this(ipAddress, port, state, 0)
        {
        }
        /// <summary>
        /// With timeout 5000 and a 100ms pulse, a connect that has not finished fails with TimedOut
        /// set within about 5100ms.
        /// </summary>
        public TcpConnectArgs(string ipAddress, int port, object state, int timeout)
        {
            IPAddress = ipAddress;
            Port = port;
            State = state;
            Timeout = timeout;
        }
    }
}
