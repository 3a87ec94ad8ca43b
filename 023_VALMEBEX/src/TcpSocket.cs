using System;
using System.Net.Sockets;

namespace VALMEBEX
{
    /// <summary>
    /// Common shape of everything handed to TCP callbacks: the socket involved plus the caller
    /// state given at the start of the operation.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public abstract class TcpOutputArgs : Dynamic
    {
        public TcpSocket Socket { get; set; }
        public object State { get; set; }
    }

    /// <summary>
    /// Input for accepting a TCP connection; the three callbacks receive success, failure and
    /// completion results.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class TcpAcceptArgs : Dynamic
    {
        public object State { get; set; }
        public SingleAction<TcpAcceptSuccessArgs> OnSuccess { get; set; }
        public SingleAction<TcpAcceptFailureArgs> OnFailure { get; set; }
        public SingleAction<TcpAcceptCompleteArgs> OnComplete { get; set; }

        /// <param name="state">
        /// The state is an object that will be carried through the Accept a Socket
        /// process and then returned in the success, failure, and complete methods.
        /// Use the state to keep track of anything necessary during asynchronous,
        /// message-based programming.
        /// </param>
        public TcpAcceptArgs(object state) 
        {
            State = state;
        }
    }

    /// <summary>
    /// AcceptSocket is the newly accepted connection, separate from Socket, which is the listening
    /// side.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class TcpAcceptSuccessArgs : TcpOutputArgs
    {
        public TcpSocket AcceptSocket { get; set; }
    }

    [System.Runtime.InteropServices.ComVisible(true)]
    public class TcpAcceptFailureArgs : TcpOutputArgs
    {
        public Exception Exception { get; set; }
    }

    [System.Runtime.InteropServices.ComVisible(true)]
    public class TcpAcceptCompleteArgs : TcpOutputArgs
    {
    }
}
