/*
 * Models an ICE transport candidate, local or parsed from a remote SDP attribute, holding its
 * address, port, type, protocol, foundation and priority. Outgoing STUN messages and application
 * data go through dispatch delegates assigned from outside, and sends are gated on State. Priority
 * is built from a type preference, a local preference and a component id, and
 * CalculateLocalPreference inverts that formula. State and priority changes raise events, and
 * state and error handling lock on an object that the constructor can share between candidates.
 * Conversions lead to and from SDP candidate attributes and to the public candidate and stats
 * types.
 */
using System;
using VALMEBEX.IceLink.Sdp.Ice;
using System.Threading;
using VALMEBEX.IceLink.Stun;

namespace VALMEBEX.IceLink.Ice
{
    internal class Candidate
    {
        /// <summary>
        /// Type preferences shared by both priority functions. They are multiplied by 0x1000000, so
        /// while the local preference stays below 65536 the type alone decides the order: host
        /// above peer reflexive, server reflexive, UDP relay, then TCP relay.
        /// </summary>
        static readonly byte HostTypePreference = 126;
        static readonly byte PeerReflexivePreference = 110;
        static readonly byte ServerReflexivePreference = 100;
        static readonly byte UdpRelayPreference = 50;
        static readonly byte TcpRelayPreference = 0;

        public string Id { get; set; }
        long _Priority;
        /// <summary>
        /// Raised by the Priority setter only when the value actually changes.
        /// </summary>
        internal event Action1<long> OnPriorityChange;
        public static long CalculatePriority(CandidateType type, int localPreference, Component component, ProtocolType protocol)
        {
            byte typePreference = 0;
            int componentId = 0;

            switch (type) {
                case CandidateType.Host:
                    typePreference = HostTypePreference;
                    break;

                case CandidateType.PeerReflexive:
                    typePreference = PeerReflexivePreference;
                    break;

                case CandidateType.ServerReflexive:
                    typePreference = ServerReflexivePreference;
                    break;

                case CandidateType.Relayed:
                    // An Unknown protocol is ranked like UDP, so only a known non-UDP relay gets
                    // the lowest preference.
                    if (protocol == ProtocolType.Udp || protocol == ProtocolType.Unknown)
                        typePreference = UdpRelayPreference;
                    else
                        typePreference = TcpRelayPreference;
                    break;
            }

            // Only Rtp and Rtcp map to component ids 1 and 2. Any other component leaves the id at
            // 0, and the range check below throws.
            switch (component) {
                case Component.Rtp:
                    componentId = 1;
                    break;

                case Component.Rtcp:
                    componentId = 2;
                    break;
            }

            if (componentId < 1 || componentId > 256)
                throw new Exception("ComponentId must be an integer from 1 to 256 inclusive.");

            // For example Host, local preference 65535, Rtp: 126*0x1000000 + 65535*0x100 +
            // (0x100-1) = 2113929216 + 16776960 + 255 = 2130706431. The arithmetic is done in int,
            // and a negative sum returns Unset (-1).
            var priority = (long)((0x1000000 * typePreference) + ((0x100) * localPreference) + (0x100 - componentId));

            if (priority >= 0)
                return priority;
            else
                return Candidate.Unset;
        }

        /// <summary>
        /// Inverts CalculatePriority. It removes the type and component terms and divides by 256.
        /// Example: 2130706431 for Host/Rtp gives (2130706431 - 2113929216 - 255) / 256 = 65535. A
        /// negative result is clamped to 0.
        /// </summary>
        public static int CalculateLocalPreference(CandidateType type, long priority, Component component, ProtocolType protocol)
        {
            byte typePreference = 0;
            int componentId = 0;

            switch (type) {
                case CandidateType.Host:
                    typePreference = HostTypePreference;
                    break;

                case CandidateType.PeerReflexive:
                    typePreference = PeerReflexivePreference;
                    break;

                case CandidateType.ServerReflexive:
                    typePreference = ServerReflexivePreference;
                    break;

                case CandidateType.Relayed:
                    if (protocol == ProtocolType.Udp || protocol == ProtocolType.Unknown)
                        typePreference = UdpRelayPreference;
                    else
                        typePreference = TcpRelayPreference;
                    break;
            }

            switch (component) {
                case Component.Rtp:
                    componentId = 1;
                    break;

                case Component.Rtcp:
                    componentId = 2;
                    break;
            }

            if (componentId < 1 || componentId > 256)
                throw new Exception("ComponentId must be an integer from 1 to 256 inclusive.");

            var x = (priority - ((((long)0x1000000) * typePreference) + (0x100 - componentId))) / 0x100;
            var localPreference = (int)x;
            if (localPreference >= 0)
                return localPreference;
            else
                return 0;
        }

        /// <summary>
        /// Candidates with the same type, mapped address, server address and protocol get the same
        /// foundation. The value is the first 32 hex characters of a SHA-1 over those fields. A
        /// missing server address hashes as "-", and any protocol other than Udp hashes as "Tcp".
        /// </summary>
        internal static string GenerateLocalCandidateFoundation(CandidateType type, string mappedIPAddress, TransportAddress serverAddress, ProtocolType protocol)
        {
            var serverAddressSig = "-";
            if (serverAddress != null && serverAddress.IPAddress != null) {
                serverAddressSig = serverAddress.IPAddress;
            }
            return HashContextBase.Compute(HashType.Sha1, String.Format("{0}|{1}|{2}|{3}", type.ToString(), mappedIPAddress, serverAddressSig, (protocol == ProtocolType.Udp ? "Udp" : "Tcp"))).ToHexString().Substring(0, 32);
        }

        /// <summary>
        /// Either the lock object passed to the constructor or a private one. State, Stop,
        /// NotifyOfSocketError and SendStunMessage all serialize on it.
        /// </summary>
        readonly object _Lock;
        protected object Lock { get { return _Lock; } }
        LocalCandidateState _State;

        public LocalCandidateState State
        {
            get
            {
                return _State;
            }
            // OnStateChange fires inside the lock, with the current Error, and only when the state
            // really changes.
            protected internal set
            {
                lock (_Lock) {
                    if (value != _State) {
                        _State = value;
                        if (OnStateChange != null)
                            OnStateChange(_State, Error);
                    }
                }
            }
        }


        public Error Error { get; protected set; }

        internal void NotifyOfSocketError(Error error)
        {
            lock (_Lock) {
                // Error is assigned before State so that the OnStateChange handler receives this
                // error. Relayed candidates also run their relay failure handling.
                Error = error;
                State = LocalCandidateState.Failed;
                if (Type == CandidateType.Relayed)
                    ((LocalRelayedCandidate)this).ProcessDSMFailure();
            }
        }

        internal void Stop()
        {
            lock (_Lock) {
                State = LocalCandidateState.Closed;
            }
        }

        internal event Action2<LocalCandidateState, Error> OnStateChange;

        internal virtual Action1<SendMessageArgs> DispatchStunMessage { get; set; }
        internal virtual Function3<DataBuffer, Candidate, TransportAddress, Error> DispatchApplicationData { get; set; }

        /// <summary>
        /// Writes the scheduled item's invocation count into a transaction transmit counter
        /// attribute before sending. The message then records how many times this item has run.
        /// </summary>
        public void SendStunAndInsertAttemptMessage(ScheduledItem item)
        {
            var stunMessageArgs = (SendMessageArgs)item.State;
            var stunMessage = stunMessageArgs.Message;
            int invocationCount = item.InvocationCount;
            stunMessage.SetTransactionTransmitCounter(new TransactionTransmitCounterAttribute(invocationCount));
            SendStunMessage(item);
        }

        /// <summary>
        /// Scheduler callback. It sends only while Ready, or while a relayed candidate's relay is
        /// Closing. Otherwise the message is dropped without notice.
        /// </summary>
        public void SendStunMessage(ScheduledItem item)
        {
            var stunMessageArgs = (SendMessageArgs)item.State;
            lock (_Lock) {
                if (State == LocalCandidateState.Ready
                    || (Type == CandidateType.Relayed && ((LocalRelayedCandidate)this).RelayState == LocalRelayedCandidateState.Closing))
                    SendStunMessage(stunMessageArgs);
            }
        }

        /// <summary>
        /// Returns the dispatcher's result. It returns null when the candidate is not Ready, or
        /// when no dispatcher is set, which is also logged. Relayed candidates pass their TURN
        /// server, others pass null.
        /// </summary>
        public Error Send(DataBuffer data, Candidate remoteCandidate)
        {
            if (State == LocalCandidateState.Ready) {
                var turnServer = this.Type == CandidateType.Relayed ? ((LocalRelayedCandidate)this).TurnServer : null;
                // Copied into a local first, so a concurrent reassignment cannot turn the delegate
                // null between the check and the call.
                var dispatchApplicationData = DispatchApplicationData;
                if (dispatchApplicationData != null) {
                    return dispatchApplicationData(data, remoteCandidate, turnServer);
                }
                else {
                    Log.Error(String.Format("Candidate {0} does not have send method assigned. Cannot send message.", this.ToString()));
                }
            }
            return null;
        }

        internal void SendStunMessage(SendMessageArgs args)
        {
            // The timestamp is recorded before dispatch. Any exception thrown by the dispatcher is
            // logged and swallowed, so callers never see send failures.
            args.DispatchTimestamp = Scheduler.GetCurrentTime();
            if (DispatchStunMessage != null) {
                try {
                    DispatchStunMessage(args);
                }
                catch (Exception ex) {
                    Log.Error(String.Format("IceLink candidate: Could not send stun message. {0}", ex.Message));
                }
            }
        }

        /// <summary>
        /// Local username fragment to authenticate STUN messages
        /// </summary>
        internal string Username { get; set; }

        /// <summary>
        /// Local password to authenticate STUN messages
        /// </summary>
        internal string Password { get; set; }

        /// <summary>
        /// Sentinel -1, used for an absent related port and for an unset priority.
        /// </summary>
        public static int Unset { get { return -1; } }
        public ProtocolType Protocol { get; private set; }
        public ProtocolType RelayProtocol { get; internal set; }
        /// <summary>
        /// Builds a new TransportAddress on every read, from the current address and port.
        /// </summary>
        public TransportAddress TransportAddress { get { return new TransportAddress(IPAddress, Port); } }
        string _IPAddress;
        public string IPAddress
        {
            get { return _IPAddress; }
            // Every assigned address passes through IPv6 normalization.
            private set { _IPAddress = SanitiseIpv6Address(value); }
        }
        public int Port { get; private set; }
        public CandidateType Type { get; private set; }
        public string RelatedIPAddress { get; private set; }
        public int RelatedPort { get; private set; }
        public string Foundation { get; private set; }
        internal long AdapterSpeed { get; set; }

        public long Priority
        {
            get { return _Priority; }
            internal set
            {
                if (_Priority != value) {
                    _Priority = value;
                    var onPriorityChange = OnPriorityChange;
                    if (onPriorityChange != null) {
                        onPriorityChange(value);
                    }
                }
            }
        }

        /// <summary>
        /// Same as the full constructor, with no related address and RelatedPort set to Unset.
        /// </summary>
        public Candidate(object lockObject, string foundation, ProtocolType protocol, string address, int port, CandidateType type) : this(lockObject, foundation, protocol, address, port, type, null, Unset) { }

        public Candidate(object lockObject, string foundation, ProtocolType protocol, string address, int port, CandidateType type, string relatedIPAddress, int relatedPort)
        {
            this.Id = Utility.GenerateId();
            this.RelayProtocol = ProtocolType.Unknown;
            // A null lock object gives this candidate a private lock. Passing one shares
            // serialization with the other candidates that hold it.
            if (lockObject == null)
                _Lock = new object();
            else
                _Lock = lockObject;
            this.Foundation = foundation;
            this.Protocol = protocol;
            IPAddress = address;
            this.Port = port;
            this.Type = type;
            this.RelatedIPAddress = relatedIPAddress;
            this.RelatedPort = relatedPort;
            // Every new candidate starts in the Ready state, so Send and SendStunMessage work at
            // once.
            State = LocalCandidateState.Ready;
        }

        /// <summary>
        /// Copies the foundation, protocol, type and priority, but not the address or port.
        /// Priority goes through its setter, so OnPriorityChange fires if the value differs.
        /// </summary>
        internal void UpdateProperties(Candidate remoteCandidate)
        {
            Foundation = remoteCandidate.Foundation;
            Protocol = remoteCandidate.Protocol;
            Type = remoteCandidate.Type;
            Priority = remoteCandidate.Priority;
        }

        /// <summary>
        /// The address splits into 8 parts only when "::" replaces exactly one zero group. For
        /// example "2001:db8::1:2:3:4:5" becomes "2001:db8:0:1:2:3:4:5". Longer runs of zeros give
        /// fewer parts and are left unchanged.
        /// </summary>
        private static string SanitiseIpv6Address(string ipv6Address)
        {
            // Deal with abbreviated version of '::' which would appear when an end point contains multiple zeroes in sequence.
            if (LocalNetwork.GetAddressType(ipv6Address) == AddressType.IPv6 && ipv6Address.Split(':').Length == 8)
                ipv6Address = ipv6Address.Replace("::", ":0:");
            return ipv6Address;
        }

        public override string ToString()
        {
            return GenerateIpPortString(IPAddress, Port);
        }

        /// <summary>
        /// A null IP gives "??:??". An IPv6 address is bracketed, so "::1" with port 5000 gives
        /// "[::1]:5000".
        /// </summary>
        internal static string GenerateIpPortString(string ip, int port)
        {
            if (ip == null)
                return "??:??";
            if (LocalNetwork.GetAddressType(ip) == AddressType.IPv6)
                ip = "[" + SanitiseIpv6Address(ip) + "]";
            return ip + ":" + port.ToString();
        }

        /// <summary>
        /// Two candidates are equal when address and port match; type, protocol and priority are
        /// ignored. A non-Candidate argument becomes null after the cast, so the member access
        /// throws, and the catch turns that into false.
        /// </summary>
        public override bool Equals(object obj)
        {
            if (obj == null)
                return false;
            try {
                var remote = obj as Candidate;
                if (this.IPAddress == remote.IPAddress && this.Port == remote.Port)
                    return true;
                return false;
            }
            catch (Exception) {
                return false; ;
            }
        }

        /// <summary>
        /// The hash uses the address and port, the same fields that Equals compares.
        /// </summary>
        public override int GetHashCode()
        {
            return (IPAddress == null ? 0 : IPAddress.GetHashCode()) ^ Port.GetHashCode();
        }

        /// <summary>
        /// Any type not matched below maps to SDP Host. Any protocol other than Tcp is written as
        /// UDP.
        /// </summary>
        public CandidateAttribute GenerateAttribute(int componentId)
        {
            var candType = Sdp.Ice.CandidateType.Host;
            if (this.Type == CandidateType.PeerReflexive)
                candType = Sdp.Ice.CandidateType.PeerReflexive;
            else if (this.Type == CandidateType.Relayed)
                candType = Sdp.Ice.CandidateType.Relayed;
            else if (this.Type == CandidateType.ServerReflexive)
                candType = Sdp.Ice.CandidateType.ServerReflexive;

            string connectionProtocol = (this.Protocol == ProtocolType.Tcp) ? TransportProtocol.Tcp : TransportProtocol.Udp;

            var candAttr = new CandidateAttribute(this.Foundation, this.Priority, this.IPAddress, this.Port, candType, this.RelatedIPAddress, this.RelatedPort, connectionProtocol, componentId);
            return candAttr;
        }

        public static Candidate FromSdpCandidateAttribute(object lockObject, CandidateAttribute candidateAttribute)
        {
            long priority = -1;
            CandidateType type = CandidateType.Host;
            if (candidateAttribute.CandidateType == Sdp.Ice.CandidateType.PeerReflexive)
                type = CandidateType.PeerReflexive;
            else if (candidateAttribute.CandidateType == Sdp.Ice.CandidateType.ServerReflexive)
                type = CandidateType.ServerReflexive;
            else if (candidateAttribute.CandidateType == Sdp.Ice.CandidateType.Relayed)
                type = CandidateType.Relayed;
            else if (candidateAttribute.CandidateType == Sdp.Ice.CandidateType.Host)
                type = CandidateType.Host;
            else
                throw new Exception("Only host, server reflexive, peer reflexive, and relayed candidates are supported by ICE.");

            // Accepts only a positive priority or the -1 sentinel. Zero and other negative values
            // throw.
            if (candidateAttribute.Priority > 0 || candidateAttribute.Priority == -1)
                priority = candidateAttribute.Priority;
            else
                throw new Exception("Invalid priority signaled for remote candidate.");

            // The protocol name is compared with the UDP name without regard to case. Every other
            // value becomes Tcp.
            ProtocolType proto = (candidateAttribute.Protocol.ToLower().Equals(TransportProtocol.Udp.ToLower())) ? ProtocolType.Udp : ProtocolType.Tcp;

            var candidate = new Candidate(lockObject, candidateAttribute.Foundation, proto, candidateAttribute.ConnectionAddress, candidateAttribute.Port, type, candidateAttribute.RelatedAddress, candidateAttribute.RelatedPort);
            // Priority is set after construction through the setter, because the constructor does
            // not take it.
            candidate.Priority = priority;
            return candidate;
        }

        /// <summary>
        /// The SDP attribute carries the component id, while the stream index becomes the media
        /// index.
        /// </summary>
        public VALMEBEX.IceLink.Candidate ToCandidate(int componentId, int streamIndex)
        {
            var candidate = new VALMEBEX.IceLink.Candidate();
            candidate.SdpCandidateAttribute = GenerateAttribute(componentId);
            candidate.SdpMediaIndex = streamIndex;
            candidate.RelayProtocol = this.RelayProtocol;
            candidate.Protocol = this.Protocol;
            return candidate;
        }

        public CandidateStats GetStats()
        {
            var stats = new CandidateStats();
            stats.Id = Id;
            // Stamped at the time of the call. Type is converted to the public enum by numeric
            // value.
            stats.Timestamp = DateTime.UtcNow;
            stats.IPAddress = IPAddress;
            stats.Port = Port;
            stats.RelatedIPAddress = RelatedIPAddress;
            stats.RelatedPort = RelatedPort;
            stats.Priority = Priority;
            stats.Protocol = Protocol;
            stats.RelayProtocol = RelayProtocol;
            stats.Type = (VALMEBEX.IceLink.CandidateType)Type;
            return stats;
        }
    }
}
