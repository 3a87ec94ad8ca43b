namespace VALMEBEX.IceLink.Ice
{
    /// <summary>
    /// Settings of an ICE transport: which pairs are kept alive, how often, and when a silent
    /// stream counts as dead.
    /// </summary>
    internal class TransportOptions
    {
        public KeepAlivePolicy KeepAlivePolicy { get; private set; }

        /// <summary>
        /// Milliseconds without traffic after which the stream counts as dead.
        /// </summary>
        public int DeadStreamTimeout { get; private set; }

        /// <summary>
        /// Milliseconds between keep-alives.
        /// </summary>
        public int KeepAliveInterval { get; private set; }

        public TransportOptions(KeepAlivePolicy keepAlivePolicy, int deadStreamTimeout, int keepAliveInterval)
        {
            KeepAlivePolicy = keepAlivePolicy;
            DeadStreamTimeout = deadStreamTimeout;
            KeepAliveInterval = keepAliveInterval;
        }
    }

    /// <summary>
    /// Settings of a gatherer: policy, servers, ports and address types, request limits, and the
    /// socket factories of the connection.
    /// </summary>
    internal class GatherOptions
    {
        public IceGatherPolicy Policy { get; private set; }

        public IceServer[] Servers { get; private set; }

        public IcePortRange PortRange { get; private set; }

        public AddressType[] AddressTypes { get; private set; }

        public int StunRequestTimeout { get; private set; }

        public int TcpConnectTimeout { get; private set; }

        public int TurnAllocateRequestLimit { get; private set; }

        public int StunBindingRequestLimit { get; private set; }

        public int StreamIndex { get; set; }

        public string[] PublicIPAddresses { get; set; }

        public string[] PrivateIPAddresses { get; set; }

        public Function1<DatagramSocketCreateArgs, DatagramSocket> CreateDatagramSocket { get; set; }

        public Function1<StreamSocketCreateArgs, StreamSocket> CreateStreamSocket { get; set; }

        /// <summary>
        /// Uses the connection's default timeouts and request limits.
        /// </summary>
        public GatherOptions(IceGatherPolicy policy, IceServer[] servers, IcePortRange portRange, AddressType[] addressTypes)
            : this(policy, servers, portRange, addressTypes, 2000, 1000, 5, 5)
        {
        }

        public GatherOptions(IceGatherPolicy policy, IceServer[] servers, IcePortRange portRange, AddressType[] addressTypes, int stunRequestTimeout, int tcpConnectTimeout, int turnAllocateRequestLimit, int stunBindingRequestLimit)
        {
            Policy = policy;
            Servers = servers;
            PortRange = portRange;
            AddressTypes = addressTypes;
            StunRequestTimeout = stunRequestTimeout;
            TcpConnectTimeout = tcpConnectTimeout;
            TurnAllocateRequestLimit = turnAllocateRequestLimit;
            StunBindingRequestLimit = stunBindingRequestLimit;
        }
    }
}
