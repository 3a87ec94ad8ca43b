using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// A server address and port.
    /// </summary>
    [ComVisible(true)]
    public class ServerAddress : TransportAddress
    {
        /// <summary>
        /// Gets the public IP address.
        /// </summary>
        /// <value>The public IP address.</value>
        public string PublicIPAddress { get; private set; }

        /// <summary>
        /// Initializes a new instance of the <see cref="ServerAddress" /> class using the specified address and port.
        /// </summary>
        /// <param name="ipAddress">The IP address.</param>
        /// <param name="port">The port.</param>
        public ServerAddress(string ipAddress, int port)
            : this(ipAddress, port, null)
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="ServerAddress" /> class using the specified address and port.
        /// </summary>
        /// <param name="ipAddress">The IP address.</param>
        /// <param name="port">The port.</param>
        /// <param name="publicIPAddress">The public IP address.</param>
        public ServerAddress(string ipAddress, int port, string publicIPAddress)
            : base(ipAddress, port)
        {
            // A null public IP address is allowed and is the default when the two-argument
            // constructor is used.
            PublicIPAddress = publicIPAddress;
        }
    }
}
