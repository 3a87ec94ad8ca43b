using System;
using System.Collections.Generic;
using VALMEBEX.IceLink.Stun;
using VALMEBEX.IceLink.Stun.Turn;

namespace VALMEBEX.IceLink.Ice
{
    /// <summary>
    /// Base of the socket managers of a gatherer: one local socket, the candidates found on it,
    /// the STUN binding and TURN allocate transactions that find them, and the TURN wrapping of
    /// outgoing relayed traffic.
    /// </summary>
    internal abstract class SocketManager
    {
        private IceGatheringState _State = IceGatheringState.New;

        protected SocketManager(object lockObject, TransactionManager manager)
        {
            Lock = lockObject;
            TransactionManager = manager;
            Id = Utility.GenerateId();
            LocalCandidates = new List<Candidate>();
            LocalRelayedCandidates = new Dictionary<string, LocalRelayedCandidate>();
            NumberOfStunRequests = new Dictionary<string, int>();
        }

        public string Id { get; private set; }

        protected object Lock { get; private set; }

        public TransactionManager TransactionManager { get; private set; }

        public GatherOptions GatherOptions { get; protected set; }

        public ProtocolType Protocol { get; protected set; }

        /// <summary>
        /// The ICE server last queried, kept for retries on its other addresses.
        /// </summary>
        public IceServer Server { get; protected set; }

        public Error Error { get; protected set; }

        public IceGatheringState State
        {
            get { return _State; }
            protected set
            {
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

        /// <summary>
        /// True while a server transaction of this manager is outstanding.
        /// </summary>
        public bool IsGathering
        {
            get { return TransactionManager.HasActiveTransactions(this); }
        }

        public bool IsTerminatingOrTerminated
        {
            get { return State == IceGatheringState.Closing || State == IceGatheringState.Closed || State == IceGatheringState.Failed; }
        }

        protected List<Candidate> LocalCandidates { get; private set; }

        /// <summary>
        /// Relayed candidates keyed by the address of their TURN server.
        /// </summary>
        protected Dictionary<string, LocalRelayedCandidate> LocalRelayedCandidates { get; private set; }

        /// <summary>
        /// Requests sent, by server IP address.
        /// </summary>
        protected Dictionary<string, int> NumberOfStunRequests { get; private set; }

        public event Action1<SocketManager> OnStateChange;

        public event Action2<SocketManager, Candidate> OnLocalCandidate;

        public event Action3<DataBuffer, Candidate, TransportAddress> OnIncomingApplicationData;

        /// <summary>
        /// Receives binding requests that match no transaction of this manager.
        /// </summary>
        public Action3<Stun.Message, Candidate, TransportAddress> OnStunRequest { get; set; }

        public Action1<SocketManager> OnAllocationMismatchException { get; set; }

        public abstract bool Start(GatherOptions options);

        protected abstract Error SendApplicationData(DataBuffer buffer, Candidate remote, TransportAddress turnRelay);

        protected abstract void CloseSocket();

        internal abstract string LocalIpAddress { get; }

        internal abstract int LocalPort { get; }

        internal abstract long AdapterSpeed { get; }

        /// <summary>
        /// Ends every transaction and relay of this manager and closes its socket.
        /// </summary>
        public void Stop()
        {
            lock (Lock)
            {
                if (State == IceGatheringState.Closed || State == IceGatheringState.Closing)
                {
                    return;
                }
                State = IceGatheringState.Closing;
            }
            TransactionManager.Remove(this);
            LocalRelayedCandidate[] relayed;
            lock (Lock)
            {
                relayed = new List<LocalRelayedCandidate>(LocalRelayedCandidates.Values).ToArray();
            }
            foreach (var candidate in relayed)
            {
                candidate.Close();
            }
            foreach (var candidate in LocalCandidates.ToArray())
            {
                candidate.Stop();
            }
            CloseSocket();
            lock (Lock)
            {
                State = IceGatheringState.Closed;
            }
        }

        protected void RaiseLocalCandidate(Candidate candidate)
        {
            lock (Lock)
            {
                LocalCandidates.Add(candidate);
                var relayed = candidate as LocalRelayedCandidate;
                if (relayed != null)
                {
                    LocalRelayedCandidates[relayed.TurnServer.ToString()] = relayed;
                }
            }
            var onLocalCandidate = OnLocalCandidate;
            if (onLocalCandidate != null)
            {
                onLocalCandidate(this, candidate);
            }
        }

        protected void OnIncomingData(DataBuffer buffer, Candidate localCandidate, TransportAddress remoteAddress)
        {
            var onIncomingApplicationData = OnIncomingApplicationData;
            if (onIncomingApplicationData != null)
            {
                onIncomingApplicationData(buffer, localCandidate, remoteAddress);
            }
        }

        /// <summary>
        /// A relay that closed or failed no longer receives traffic for this manager.
        /// </summary>
        protected void ProcessRelayedCandidateStateChanged(LocalRelayedCandidate candidate)
        {
            if (candidate.RelayState == LocalRelayedCandidateState.Closed || candidate.RelayState == LocalRelayedCandidateState.Failed)
            {
                lock (Lock)
                {
                    LocalRelayedCandidates.Remove(candidate.TurnServer.ToString());
                }
            }
        }

        protected void RemoveTransaction(ScheduledItem item)
        {
            TransactionManager.Remove(item, this);
        }

        /// <summary>
        /// Sends a STUN binding request to a server, retransmitted with doubling intervals until
        /// a response or the STUN request timeout.
        /// </summary>
        protected void ServerBind(TransportAddress address, string nonce, Action1<ScheduledItem> send, Action1<SendRequestSuccessArgs> onResponse, Action1<ScheduledItem> onTimeout)
        {
            var request = new BindingRequest();
            if (nonce != null)
            {
                request.SetNonce(new NonceAttribute(nonce));
            }
            AddServerTransaction(new SendMessageArgs(request, address) { OnResponse = onResponse }, send, onTimeout);
        }

        /// <summary>
        /// Sends a TURN allocate request for a UDP relay. Credentials go with it once the server
        /// has named its realm and nonce.
        /// </summary>
        protected void ServerAllocate(string username, string password, string ipAddress, int port, bool raiseServerReflexiveCandidates, string nonce, string realm, Action1<ScheduledItem> send, Action1<SendRequestSuccessArgs> onResponse, Action1<ScheduledItem> onTimeout)
        {
            var request = new AllocateRequest();
            request.SetRequestedTransport(new RequestedTransportAttribute(17));
            request.SetUsername(new UsernameAttribute(username ?? string.Empty));
            if (nonce != null && realm != null)
            {
                request.SetNonce(new NonceAttribute(nonce));
                request.SetRealm(new RealmAttribute(realm));
                request.SetMessageIntegrity(new MessageIntegrityAttribute(Stun.Utility.CreateLongTermKey(username ?? string.Empty, realm, password ?? string.Empty)));
            }
            var args = new SendMessageArgs(request, new TransportAddress(ipAddress, port))
            {
                RelayPassword = password,
                RaiseServerReflexiveCandidates = raiseServerReflexiveCandidates,
                OnResponse = onResponse
            };
            AddServerTransaction(args, send, onTimeout);
        }

        private void AddServerTransaction(SendMessageArgs args, Action1<ScheduledItem> send, Action1<ScheduledItem> onTimeout)
        {
            lock (Lock)
            {
                int count;
                NumberOfStunRequests.TryGetValue(args.Address.IPAddress, out count);
                NumberOfStunRequests[args.Address.IPAddress] = count + 1;
            }
            var item = new ScheduledItem(send, 0, 500, GatherOptions.StunRequestTimeout, ScheduledItem.Unset)
            {
                State = args,
                IntervalBackoffMultiplier = 2.0f,
                TimeoutCallback = onTimeout,
                RecordDetailedInvocationTimes = true
            };
            TransactionManager.AddTransaction(item, this);
        }

        /// <summary>
        /// Wraps a message for a peer in a TURN Send indication addressed to the relay. Without a
        /// relay the buffer and address pass unchanged.
        /// </summary>
        protected void TurnPreProcess(DataBuffer buffer, TransportAddress address, TransportAddress turnRelay, out DataBuffer preprocessed, out TransportAddress destination)
        {
            if (turnRelay == null)
            {
                preprocessed = buffer;
                destination = address;
                return;
            }
            var indication = new SendIndication();
            indication.SetXorPeerAddress(new XorPeerAddressAttribute(address.IPAddress, address.Port, indication.TransactionId));
            indication.SetData(new DataAttribute(buffer));
            preprocessed = DataBuffer.Allocate(indication.GetLength());
            indication.WriteTo(preprocessed);
            destination = turnRelay;
        }
    }
}
