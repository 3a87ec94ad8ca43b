/*
 * Keeps one TURN allocation alive as a local relayed candidate. After
 * StartScheduleRefreshTransactions, each Refresh request is built, signed with a long-term key
 * from username, realm and password, and handed to the transaction manager as a scheduled item. A
 * successful response stores the new lifetime and round-trip times and schedules the next refresh,
 * while a stale-nonce error retries at once with the new nonce. Any other error, or a timeout,
 * marks the relay Failed. RelayState moves between Allocated and Refreshing while refreshes run,
 * and ends Closed after Close or Failed after a socket failure.
 */
using System;
using VALMEBEX.IceLink.Stun;
using VALMEBEX.IceLink.Stun.Turn;

namespace VALMEBEX.IceLink.Ice
{
    /// <summary>
    /// A local candidate on a TURN relay. It keeps its allocation alive with Refresh requests
    /// a minute before the lifetime runs out and signs its requests with the long-term key.
    /// </summary>
    internal class LocalRelayedCandidate : Candidate
    {
        /// <summary>
        /// This margin, in seconds, is also the smallest remaining delay before RefreshDelay
        /// switches to half the lifetime.
        /// </summary>
        private const int RefreshMarginSeconds = 60;

        private LocalRelayedCandidateState _RelayState = LocalRelayedCandidateState.Allocated;
        /// <summary>
        /// The allocation lifetime in seconds, replaced by each successful refresh response that
        /// carries one.
        /// </summary>
        private long _Lifetime;
        private string _Username;
        private string _Password;
        private TransactionManager _TransactionManager;
        private int _StunRequestTimeout;
        /// <summary>
        /// The current refresh item, kept so that CancelRefresh can remove it from the transaction
        /// manager.
        /// </summary>
        private ScheduledItem _RefreshItem;

        public LocalRelayedCandidate(object lockObject, string foundation, ProtocolType protocol, string relayedIPAddress, int relayedPort, string mappedIPAddress, int mappedPort,
            long lifetime, string username, string password, string nonce, string realm, TransportAddress turnServer, TransactionManager transactionManager, int stunRequestTimeout)
            : base(lockObject, foundation, protocol, relayedIPAddress, relayedPort, CandidateType.Relayed, mappedIPAddress, mappedPort)
        {
            _Lifetime = lifetime;
            _Username = username;
            _Password = password;
            Nonce = nonce;
            Realm = realm;
            TurnServer = turnServer;
            _TransactionManager = transactionManager;
            _StunRequestTimeout = stunRequestTimeout;
            // A value of -1 marks that no relay round-trip time has been measured yet.
            LastRelayServerRoundTripTime = -1;
            SmoothedRelayServerRoundTripTime = -1;
        }

        public TransportAddress TurnServer { get; private set; }

        public string Nonce { get; set; }

        public string Realm { get; private set; }

        public int LastRelayServerRoundTripTime { get; set; }

        public int SmoothedRelayServerRoundTripTime { get; set; }

        internal Action1<LocalRelayedCandidate> OnRelayStateChanged { get; set; }

        public LocalRelayedCandidateState RelayState
        {
            get { return _RelayState; }
            private set
            {
                // Writing the same state raises nothing. The handler runs on the calling thread,
                // and inside the lock wherever the setter is called under it.
                if (_RelayState != value)
                {
                    _RelayState = value;
                    var onRelayStateChanged = OnRelayStateChanged;
                    if (onRelayStateChanged != null)
                    {
                        onRelayStateChanged(this);
                    }
                }
            }
        }

        /// <summary>
        /// A CreatePermission request for a peer address, signed like every request to the relay.
        /// </summary>
        public Stun.Message GeneratePermissionRequest(string peerIPAddress)
        {
            var request = new CreatePermissionRequest();
            // TURN permissions are per IP address, so the port is 0. The XOR mapping uses this
            // request's own transaction id.
            request.SetXorPeerAddress(new XorPeerAddressAttribute(peerIPAddress, 0, request.TransactionId));
            Sign(request);
            return request;
        }

        public void StartScheduleRefreshTransactions()
        {
            ScheduleRefresh(RefreshDelay());
        }

        /// <summary>
        /// The socket under the relay failed, so the allocation is gone.
        /// </summary>
        public void ProcessDSMFailure()
        {
            // The refresh is cancelled before the state becomes Failed, and Failed makes a later
            // Close return without sending anything.
            CancelRefresh();
            RelayState = LocalRelayedCandidateState.Failed;
        }

        /// <summary>
        /// Releases the allocation with a zero-lifetime Refresh and stops refreshing.
        /// </summary>
        public void Close()
        {
            lock (Lock)
            {
                // Closed and Failed candidates have no allocation left to release.
                if (RelayState == LocalRelayedCandidateState.Closed || RelayState == LocalRelayedCandidateState.Failed)
                {
                    return;
                }
                RelayState = LocalRelayedCandidateState.Closing;
            }
            // The pending refresh is removed before the release is sent, so it cannot renew the
            // allocation afterwards.
            CancelRefresh();
            var request = new RefreshRequest();
            request.SetLifetime(new LifetimeAttribute(0));
            Sign(request);
            // The release has no OnResponse, so its reply is not acted on, and the state becomes
            // Closed without waiting for it.
            SendStunMessage(new SendMessageArgs(request, TurnServer));
            lock (Lock)
            {
                RelayState = LocalRelayedCandidateState.Closed;
            }
        }

        private int RefreshDelay()
        {
            // For example, a 600-second lifetime gives 540 s, so 540000 ms, and a 120-second
            // lifetime gives 60000 ms. A 100-second lifetime gives 40, below the margin, so half
            // the lifetime, 50000 ms. A lifetime of 0 or 1 gives 1000 ms through the one-second
            // floor.
            long seconds = _Lifetime - RefreshMarginSeconds;
            if (seconds < RefreshMarginSeconds)
            {
                seconds = _Lifetime / 2;
            }
            return (int)(Math.Max(1, seconds) * 1000);
        }

        private void ScheduleRefresh(int delay)
        {
            // The message is built and signed with the nonce held at this moment. A new nonce
            // takes effect only through a fresh ScheduleRefresh.
            var request = new RefreshRequest();
            request.SetLifetime(new LifetimeAttribute(_Lifetime));
            Sign(request);
            var args = new SendMessageArgs(request, TurnServer)
            {
                RelayPassword = _Password,
                OnResponse = ProcessRefreshResponse
            };
            lock (Lock)
            {
                // This check runs under the lock, so a refresh response that arrives after Close
                // or a failure schedules nothing more.
                if (RelayState == LocalRelayedCandidateState.Closing || RelayState == LocalRelayedCandidateState.Closed || RelayState == LocalRelayedCandidateState.Failed)
                {
                    return;
                }
                _RefreshItem = new ScheduledItem(SendRefresh, delay, 500, _StunRequestTimeout, ScheduledItem.Unset)
                {
                    State = args,
                    IntervalBackoffMultiplier = 2.0f,
                    TimeoutCallback = RefreshTimedout,
                    RecordDetailedInvocationTimes = true
                };
            }
            _TransactionManager.AddTransaction(_RefreshItem, this);
        }

        private void SendRefresh(ScheduledItem item)
        {
            lock (Lock)
            {
                // Only Allocated moves to Refreshing, so a later call while already Refreshing
                // leaves the state alone.
                if (RelayState == LocalRelayedCandidateState.Allocated)
                {
                    RelayState = LocalRelayedCandidateState.Refreshing;
                }
            }
            SendStunAndInsertAttemptMessage(item);
        }

        private void ProcessRefreshResponse(SendRequestSuccessArgs e)
        {
            var item = e.Item;
            // The finished item is removed before the response is judged. Each outcome below then
            // either schedules a new item or ends refreshing.
            _TransactionManager.Remove(item, this);
            var error = DatagramSocketManager.ValidateResponse((SendMessageArgs)item.State, e.Response, e.RemoteAddress);
            if (error == null)
            {
                // Without a lifetime attribute, the previous lifetime is kept for the next delay.
                var lifetime = e.Response.GetLifetime();
                if (lifetime != null)
                {
                    _Lifetime = lifetime.Lifetime;
                }
                // A negative result means no usable round-trip time, so the stored times are left
                // as they were.
                int rtt = TransactionManager.CalculateInstantaneousRtt(true, e, true, Scheduler.GetCurrentTime());
                if (rtt >= 0)
                {
                    LastRelayServerRoundTripTime = rtt;
                    SmoothedRelayServerRoundTripTime = TransactionManager.CalculateSmoothedRtt(rtt, SmoothedRelayServerRoundTripTime);
                }
                lock (Lock)
                {
                    if (RelayState == LocalRelayedCandidateState.Refreshing)
                    {
                        RelayState = LocalRelayedCandidateState.Allocated;
                    }
                }
                ScheduleRefresh(RefreshDelay());
            }
            else if (error.Code == ErrorCode.StunStaleNonce && ((StaleNonceError)error).Nonce != null)
            {
                // Retried at once with the nonce the server handed out.
                Nonce = ((StaleNonceError)error).Nonce.Value;
                ScheduleRefresh(0);
            }
            else
            {
                Log.Debug(string.Format("TURN refresh for relayed candidate {0} failed: {1}", TransportAddress.ToString(), error.GetDescription()));
                // No further refresh is scheduled after a failed response.
                RelayState = LocalRelayedCandidateState.Failed;
            }
        }

        private void RefreshTimedout(ScheduledItem item)
        {
            _TransactionManager.Remove(item, this);
            Log.Debug(string.Format("TURN refresh for relayed candidate {0} timed out.", TransportAddress.ToString()));
            // A timed-out refresh ends refreshing for good; no retry is scheduled.
            RelayState = LocalRelayedCandidateState.Failed;
        }

        private void CancelRefresh()
        {
            var item = _RefreshItem;
            if (item != null)
            {
                _TransactionManager.Remove(item, this);
            }
        }

        private void Sign(Stun.Message request)
        {
            // Realm and nonce attributes are added only when set. In the key, a missing username,
            // realm or password becomes an empty string.
            request.SetUsername(new UsernameAttribute(_Username ?? string.Empty));
            if (Realm != null)
            {
                request.SetRealm(new RealmAttribute(Realm));
            }
            if (Nonce != null)
            {
                request.SetNonce(new NonceAttribute(Nonce));
            }
            request.SetMessageIntegrity(new MessageIntegrityAttribute(Stun.Utility.CreateLongTermKey(_Username ?? string.Empty, Realm ?? string.Empty, _Password ?? string.Empty)));
        }
    }
}
