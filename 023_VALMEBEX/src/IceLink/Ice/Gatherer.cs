/*
 * Gathers the local ICE candidates of one component by opening one datagram socket per local
 * address. Each socket goes to a DatagramSocketManager that shares this gatherer's lock and
 * transaction manager. Start moves the gatherer from New to Gathering, then for each address binds
 * a socket, wires the manager's events back here, and asks it for candidates from every configured
 * server. Each candidate a manager raises gets its priority here, with earlier addresses
 * preferred, is added to the local list and is passed on through OnLocalCandidate. Manager state
 * changes drive UpdateState, which ends gathering as Complete or Failed, and Stop takes every
 * manager down through Closing to Closed.
 */
using System;
using System.Collections.Generic;

namespace VALMEBEX.IceLink.Ice
{
    /// <summary>
    /// Gathers the local candidates of one ICE component: one UDP socket manager per local
    /// address, each raising its host candidate and, through the configured STUN and TURN
    /// servers, its server-reflexive and relayed candidates.
    /// </summary>
    internal class Gatherer
    {
        /// <summary>
        /// This lock is shared with the socket managers and any RTCP gatherer. The candidate list,
        /// the manager list and state changes below are made under it.
        /// </summary>
        private object _Lock;
        private Scheduler _Scheduler;
        /// <summary>
        /// The state moves New to Gathering to Complete or Failed, and through Closing to Closed on
        /// Stop. Start is accepted only from New.
        /// </summary>
        private IceGatheringState _State = IceGatheringState.New;
        private List<SocketManager> _SocketManagers = new List<SocketManager>();
        private List<Candidate> _LocalCandidates = new List<Candidate>();

        public Gatherer(object lockObject, Scheduler scheduler, GatherOptions options, IceParameters localParameters)
            : this(lockObject, scheduler, options, localParameters, Component.Rtp)
        {
        }

        /// <summary>
        /// This constructor is reached through the public one, for Rtp, and through
        /// CreateRtcpGatherer, for Rtcp. Each gatherer gets its own id and transaction manager but
        /// shares the lock.
        /// </summary>
        private Gatherer(object lockObject, Scheduler scheduler, GatherOptions options, IceParameters localParameters, Component component)
        {
            _Lock = lockObject;
            _Scheduler = scheduler;
            Id = Utility.GenerateId();
            Options = options;
            LocalParameters = localParameters;
            Component = component;
            TransactionManager = new TransactionManager(lockObject, scheduler);
        }

        public string Id { get; private set; }

        public GatherOptions Options { get; private set; }

        public IceParameters LocalParameters { get; private set; }

        public Component Component { get; private set; }

        public TransactionManager TransactionManager { get; private set; }

        public Error Error { get; private set; }

        public bool ClosingShouldNotTriggerGlobalNonGracefulShutdown { get; set; }

        /// <summary>
        /// The gatherer of the RTCP component when RTP and RTCP are not multiplexed.
        /// </summary>
        public Gatherer RelatedRtcpGatherer { get; private set; }

        public IceGatheringState State
        {
            get { return _State; }
            private set
            {
                // Setting the same state again raises nothing. The handler runs on the caller's
                // thread, often while _Lock is held, as in Start and UpdateState.
                if (_State != value)
                {
                    _State = value;
                    var onStateChange = OnStateChange;
                    if (onStateChange != null)
                    {
                        onStateChange(this);
                    }
                }
            }
        }

        public Candidate[] LocalCandidates
        {
            // A copy is returned, so callers can iterate while managers keep adding candidates.
            get { lock (_Lock) { return _LocalCandidates.ToArray(); } }
        }

        /// <summary>
        /// The first host candidate, else the first candidate found.
        /// </summary>
        public Candidate DefaultLocalCandidate
        {
            get
            {
                lock (_Lock)
                {
                    foreach (var candidate in _LocalCandidates)
                    {
                        if (candidate.Type == CandidateType.Host)
                        {
                            return candidate;
                        }
                    }
                    return _LocalCandidates.Count > 0 ? _LocalCandidates[0] : null;
                }
            }
        }

        public event Action2<Gatherer, Candidate> OnLocalCandidate;

        public event Action1<Gatherer> OnStateChange;

        public event Action3<DataBuffer, Candidate, TransportAddress> OnIncomingApplicationData;

        /// <summary>
        /// Receives binding requests from peers that match no transaction of this gatherer.
        /// </summary>
        public Action3<Stun.Message, Candidate, TransportAddress> OnStunRequest { get; set; }

        public Gatherer CreateRtcpGatherer()
        {
            lock (_Lock)
            {
                // The RTCP gatherer is created in state New; nothing here starts it.
                RelatedRtcpGatherer = new Gatherer(_Lock, _Scheduler, Options, LocalParameters, Component.Rtcp);
                return RelatedRtcpGatherer;
            }
        }

        public void RemoveRtcpGatherer()
        {
            lock (_Lock)
            {
                RelatedRtcpGatherer = null;
            }
        }

        /// <summary>
        /// Opens a socket on every local address and starts gathering on it.
        /// </summary>
        public bool Start()
        {
            lock (_Lock)
            {
                // A second Start, or a Start after Stop, throws instead of reopening sockets.
                if (State != IceGatheringState.New)
                {
                    throw new Exception(string.Format("Cannot start gatherer {0}: it is in {1} state.", Id, State.ToString()));
                }
                State = IceGatheringState.Gathering;
            }
            // The transaction manager is started before any socket manager that is given it is
            // created.
            TransactionManager.Start();

            var addresses = LocalAddresses();
            for (int i = 0; i < addresses.Length; i++)
            {
                var socket = CreateSocket(addresses[i].IPAddress);
                if (socket == null)
                {
                    // An address that cannot be bound is skipped. It gets no manager, so it never
                    // holds UpdateState back.
                    continue;
                }
                socket.AdapterSpeed = addresses[i].AdapterSpeed;
                var manager = new DatagramSocketManager(_Lock, socket, TransactionManager);
                // Earlier addresses get a higher local preference: indexes 0, 1 and 2 give 65535,
                // 65534 and 65533. The variable is declared inside the loop, so each lambda keeps
                // its own value.
                int localPreference = 65535 - i;
                manager.OnLocalCandidate += (m, candidate) => ProcessLocalCandidate(candidate, localPreference);
                manager.OnIncomingApplicationData += ProcessIncomingApplicationData;
                manager.OnStunRequest = ProcessStunRequest;
                manager.OnStateChange += ProcessSocketManagerStateChange;
                // The manager is listed before its Start, so state changes it raises during Start
                // already count in UpdateState.
                lock (_Lock)
                {
                    _SocketManagers.Add(manager);
                }
                try
                {
                    manager.Start(Options);
                    if (Options.Servers != null)
                    {
                        foreach (var server in Options.Servers)
                        {
                            manager.GatherLocalNonHostCandidates(server, Options.Policy);
                        }
                    }
                }
                catch (Exception ex)
                {
                    // A failure on one address stops only that manager; the other addresses still
                    // gather.
                    Log.Debug(string.Format("Gatherer {0} could not gather on {1}: {2}", Id, addresses[i].IPAddress, ex.Message));
                    manager.Stop();
                }
            }
            // This call lets gathering end even when no manager raised a state change. For
            // example, if no address could be bound, there are no managers and no candidates, so
            // the state becomes Failed.
            UpdateState();
            // Every path that does not throw returns true.
            return true;
        }

        public void Stop()
        {
            SocketManager[] managers;
            lock (_Lock)
            {
                // Repeated Stop calls return here, so the managers are stopped only once.
                if (State == IceGatheringState.Closing || State == IceGatheringState.Closed)
                {
                    return;
                }
                State = IceGatheringState.Closing;
                // The managers are copied under the lock and then stopped after this method
                // releases it.
                managers = _SocketManagers.ToArray();
            }
            foreach (var manager in managers)
            {
                // The handler is removed first, so state changes made while a manager stops do not
                // call back into UpdateState.
                manager.OnStateChange -= ProcessSocketManagerStateChange;
                manager.Stop();
            }
            lock (_Lock)
            {
                State = IceGatheringState.Closed;
            }
        }

        public Candidate FindMatchingLocalCandidate(string ipAddress, int port)
        {
            lock (_Lock)
            {
                foreach (var candidate in _LocalCandidates)
                {
                    // Matching uses address and port only, and the first match wins regardless of
                    // candidate type.
                    if (candidate.IPAddress == ipAddress && candidate.Port == port)
                    {
                        return candidate;
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// Keeps a peer-reflexive candidate learned from a check; an equal candidate already held
        /// is returned in its place.
        /// </summary>
        public Candidate RegisterLocalPeerReflexiveCandidate(Candidate candidate)
        {
            lock (_Lock)
            {
                // FindMatchingLocalCandidate takes the lock again. C# locks are reentrant on the
                // same thread, so the lookup and the add form one atomic step.
                var existing = FindMatchingLocalCandidate(candidate.IPAddress, candidate.Port);
                if (existing != null)
                {
                    return existing;
                }
                // Unlike candidates from the socket managers, this one gets no priority here and
                // raises no OnLocalCandidate.
                _LocalCandidates.Add(candidate);
                return candidate;
            }
        }

        private LocalAddress[] LocalAddresses()
        {
            var privateAddresses = Options.PrivateIPAddresses;
            // Configured private addresses replace discovery. They carry an adapter speed of 0 and
            // an unknown network type.
            if (privateAddresses != null && privateAddresses.Length > 0)
            {
                var addresses = new LocalAddress[privateAddresses.Length];
                for (int i = 0; i < privateAddresses.Length; i++)
                {
                    addresses[i] = new LocalAddress(privateAddresses[i], null, 0, NetworkType.Unknown);
                }
                return addresses;
            }
            try
            {
                return LocalNetwork.GetLocalAddresses(Options.AddressTypes);
            }
            catch (Exception ex)
            {
                Log.Debug(string.Format("Gatherer {0} could not list local addresses: {1}", Id, ex.Message));
                // A failed lookup yields no addresses, which makes Start end in Failed.
                return new LocalAddress[0];
            }
        }

        /// <summary>
        /// A socket from the connection's factory, or a UDP socket, bound to the address on the
        /// first free port of the port range.
        /// </summary>
        private DatagramSocket CreateSocket(string ipAddress)
        {
            // The socket family follows the address, so an IPv6 address gets an IPv6 socket.
            bool ipv6 = LocalNetwork.GetAddressType(ipAddress) == AddressType.IPv6;
            DatagramSocket socket = null;
            var create = Options.CreateDatagramSocket;
            if (create != null)
            {
                // The factory may return null, in which case a plain UdpSocket is used.
                socket = create(new DatagramSocketCreateArgs(ipv6) { StreamIndex = Options.StreamIndex });
            }
            if (socket == null)
            {
                socket = new UdpSocket(ipv6);
            }

            var range = Options.PortRange;
            // With no range, or a minimum of 0 or less, the socket is bound once to port 0.
            int minimum = range == null ? 0 : range.Minimum;
            int maximum = range == null ? 0 : range.Maximum;
            if (minimum <= 0)
            {
                bool addressInUse;
                if (socket.Bind(ipAddress, 0, out addressInUse))
                {
                    return socket;
                }
            }
            else
            {
                // Ports are tried upward, and the loop runs at least once even if the maximum is
                // below the minimum. For a range of 5000 to 5002 it tries 5000, 5001 and 5002. A
                // failure for any reason other than the address being in use ends the search at
                // once.
                for (int port = minimum; port <= Math.Max(minimum, maximum); port++)
                {
                    bool addressInUse;
                    if (socket.Bind(ipAddress, port, out addressInUse))
                    {
                        return socket;
                    }
                    if (!addressInUse)
                    {
                        break;
                    }
                }
            }
            // On failure the socket is closed here, and the null return tells Start to skip the
            // address.
            socket.Close();
            Log.Debug(string.Format("Gatherer {0} could not bind a socket on {1}.", Id, ipAddress));
            return null;
        }

        private void ProcessLocalCandidate(Candidate candidate, int localPreference)
        {
            // The priority combines the candidate type, the address's local preference, the
            // component and the relay protocol. The same address can therefore rank differently
            // for RTP and RTCP.
            candidate.Priority = Candidate.CalculatePriority(candidate.Type, localPreference, Component, candidate.RelayProtocol);
            lock (_Lock)
            {
                _LocalCandidates.Add(candidate);
            }
            var onLocalCandidate = OnLocalCandidate;
            if (onLocalCandidate != null)
            {
                // The event is raised outside the lock, after the candidate is already listed.
                onLocalCandidate(this, candidate);
            }
        }

        private void ProcessIncomingApplicationData(DataBuffer buffer, Candidate localCandidate, TransportAddress remoteAddress)
        {
            var onIncomingApplicationData = OnIncomingApplicationData;
            if (onIncomingApplicationData != null)
            {
                onIncomingApplicationData(buffer, localCandidate, remoteAddress);
            }
        }

        private void ProcessStunRequest(Stun.Message message, Candidate localCandidate, TransportAddress remoteAddress)
        {
            var onStunRequest = OnStunRequest;
            if (onStunRequest != null)
            {
                onStunRequest(message, localCandidate, remoteAddress);
            }
        }

        private void ProcessSocketManagerStateChange(SocketManager manager)
        {
            // A change in any manager's state triggers a re-check of the whole gatherer.
            UpdateState();
        }

        /// <summary>
        /// Gathering is complete once no socket manager is still gathering; it failed when no
        /// candidate was found at all.
        /// </summary>
        private void UpdateState()
        {
            lock (_Lock)
            {
                if (State != IceGatheringState.Gathering)
                {
                    return;
                }
                // A single manager still in New or Gathering keeps the whole gatherer in
                // Gathering.
                foreach (var manager in _SocketManagers)
                {
                    if (manager.State == IceGatheringState.New || manager.State == IceGatheringState.Gathering)
                    {
                        return;
                    }
                }
                // Peer-reflexive candidates added through RegisterLocalPeerReflexiveCandidate also
                // count toward this total.
                if (_LocalCandidates.Count > 0)
                {
                    State = IceGatheringState.Complete;
                }
                else
                {
                    // Error is set before State, so OnStateChange handlers already see it when
                    // Failed is raised.
                    Error = new Error(ErrorCode.IceLocalServerReflexiveCandidateError, new Exception("No local candidates could be gathered."));
                    State = IceGatheringState.Failed;
                }
            }
        }
    }
}
