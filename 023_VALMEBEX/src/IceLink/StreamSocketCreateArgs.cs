namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Represents the args for creating a socket.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class StreamSocketCreateArgs
    {
        /// <summary>
        /// Whether or not the socket we are creating is a server socket.
        /// </summary>
        public bool Server { get; private set; }

        /// <summary>
        /// Whether or not the socket should use IPv6.
        /// </summary>
        public bool IPv6 { get; private set; }

        /// <summary>
        /// Whether or not the socket should be secure.
        /// </summary>
        public bool Secure { get; private set; }

        /// <summary>
        /// The index of the current stream.
        /// </summary>
        public int StreamIndex { get; set; }

        /// <summary>
        /// Initializes an instance of StreamSocketCreateArgs.
        /// </summary>
        /// <param name="server">Whether or not the connection is a server connection.</param>
        /// <param name="ipv6">Whether or not to use IPv6.</param>
        /// <param name="secure">Whether or not the socket should be secure.</param>
        public StreamSocketCreateArgs(bool server, bool ipv6, bool secure)
        {
            // Server, IPv6 and Secure are fixed at construction. Only StreamIndex can be changed
            // afterwards.
            Server = server;
            IPv6 = ipv6;
            Secure = secure;
        }
    }
}
