using System.Net.Sockets;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink{
    /// <summary>
    /// Provides a transport mechanism for exchanging data.
    /// </summary>
	[ComVisible(true)]
	public abstract class Transport : Dynamic
    
    {
        /// <summary>
        /// Occurs when data is received on the transport.
        /// </summary>
        public abstract event Action1<DataBuffer> OnReceive;

        /// <summary>
        /// Sends data on the transport.
        /// </summary>
        /// <param name="buffer">The data buffer.</param>
		public abstract void Send(DataBuffer buffer);

        /// <summary>
        /// Gets whether or not the transport is closed.
        /// </summary>
        public abstract bool IsClosed { get; }

        /// <summary>
        /// Gets the round-trip time in milliseconds.
        /// </summary>
        public virtual int RoundTripTime { get { return -1; } }
    }
}
