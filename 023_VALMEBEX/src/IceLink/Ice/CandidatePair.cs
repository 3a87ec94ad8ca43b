/*
 * Manages one ICE candidate pair: a local candidate and a remote candidate, the ordering priority
 * computed from both, and the pair's lifecycle state. CheckForConnectivity sends STUN binding
 * checks through a scheduled item in the shared TransactionManager. For relayed local candidates,
 * StartPermissionRequests keeps TURN CreatePermission requests refreshing. MaybeStartKeepAlives
 * chains periodic binding requests, and VerifyConnectivity moves the pair between Succeeded and
 * ConnectivityLost based on when data last arrived. Failed and Closed are terminal: entering
 * either cancels every scheduled transaction and detaches candidate events. Most state changes run
 * under a lock object supplied by the creator, so other holders of that object serialize with the
 * pair.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Xml.Serialization;
using VALMEBEX.IceLink;
using VALMEBEX.IceLink.Stun;
using VALMEBEX.IceLink.Stun.Ice;
using VALMEBEX.IceLink.Stun.Turn;

namespace VALMEBEX.IceLink.Ice
{
    //http://tools.ietf.org/html/draft-ietf-mmusic-ice-19#section-5.7.4 - Computing Pair Priority and Ordering Pairs
    /// <summary>
    /// Represents a remote ICE candidate and corresponding local base ICE candidate which form a single candidate pair. References:
    /// <ul>
    /// <li><a href="http://tools.ietf.org/html/draft-ietf-mmusic-ice-19#section-5.7.4" target="_blank">ICE - Computing pair priority and ordering pairs</a></li>
    /// </ul>
    /// </summary>
    internal class CandidatePair
    {
        private static ILog _Log = Log.GetLogger(typeof(CandidatePair));
        private bool verboseDebugMessages = false;

        /// <summary>
        /// Generated once per pair and stamped on every outgoing request as CandidatePairId, so
        /// responses can be tied back to this pair.
        /// </summary>
        private string _Id = Utility.GenerateId();

        /// <summary>
        /// Set to true in the constructor only for relayed local candidates. It is cleared by the
        /// first successful CreatePermission response, which raises
        /// OnOriginalRelayPermissionsObtained.
        /// </summary>
        private bool _AwaitingOriginalRelayPermissions;

        private Candidate _Local;
        private Candidate _Remote;
        private IceParameters _LocalParameters;
        private IceParameters _RemoteParameters;
        private IceRole _LocalRole;
        private long _TieBreaker;
        private Component _Component;

        internal Action1<CandidatePair> OnPriorityChange;

        private TransactionManager _TransactionManager;

        /// <summary>
        /// Not created here but passed in by the constructor. Every lock in this class uses this
        /// shared object, so the creator's other users of it are serialized with this pair.
        /// </summary>
        private object _Lock;

        private ScheduledItem _ConnectivityCheckScheduledItem;

        /// <summary>
        /// Compared with the age of the last received data in VerifyConnectivity. The larger of
        /// this value and KeepAliveInterval + 1000 is the silence allowed before connectivity is
        /// declared lost.
        /// </summary>
        private int _KeepAliveTimeout = 3000;

        /// <summary>
        /// Stays 0 until a CreatePermission succeeds, then holds the current time plus 300000.
        /// </summary>
        private long _PermissionExpiresTimestamp;

        private ScheduledItem _RelayPermissionsRefreshScheduledItem; // Permissions need to be refreshed every 5 minutes according to the TURN Draft #18.

        /// <summary>
        /// Gates every permission send, reschedule and log in this class. It is volatile because
        /// scheduler callbacks read it from other threads; it is cleared when the pair enters a
        /// terminal state.
        /// </summary>
        private volatile bool _RelayPermissionsActive;

        /// <summary>
        /// Set by MaybeStartKeepAlives and cleared on teardown. DispatchActiveKeepAlive checks it
        /// before sending and before chaining the next keep-alive item.
        /// </summary>
        private volatile bool _KeepAliveActive;

        private ScheduledItem _KeepAliveScheduledItem;

        /// <summary>
        /// Used as the lifetime of both connectivity-check and permission scheduled items, and read
        /// through RelayConnectionTimeout.
        /// </summary>
        private int _ConnectionTimeout = 10000;

        private CandidatePairState _State = CandidatePairState.New;

        /// <summary>
        /// Wired in the constructor to the active and passive keep-alive handlers. The delegates
        /// are handed to PrepareBindingRequestContext as response listeners, so they can be
        /// replaced before keep-alives start.
        /// </summary>
        internal Action1<SendRequestSuccessArgs> OnKeepAliveActiveResponseReceived;
        internal Action1<SendRequestSuccessArgs> OnKeepAlivePassiveResponseReceived;

        /// <summary>
        /// Unset until something is received. VerifyConnectivity treats Unset as "received now", so
        /// the silence timer starts at the first verification.
        /// </summary>
        private long _LastReceivedSomethingTimestamp = ScheduledItem.Unset;

        // Stats
        public int _LastRoundTripTime = 0;
        /// <summary>
        /// Stays -1 until the first round-trip sample is fed through
        /// TransactionManager.CalculateSmoothedRtt.
        /// </summary>
        private int _SmoothedRoundTripTime = -1;
        

        private AtomicLong BytesSent = new AtomicLong(); // Total bytes successfully sent from self to remote.
        private AtomicLong BytesReceived = new AtomicLong(); // Total bytes successfully received from remote.
        
        // For sending requests: Binding - Allocate - CreatePermission - ChannelBind
        // Request count == Responses received + retransmissions
        private AtomicLong RequestsSent = new AtomicLong(); // Total count (retransmissions inclusive)

        // For receiving responses: Binding - Allocate - CreatePermission
        private AtomicLong ResponsesReceived = new AtomicLong(); // Total count (retransmissions inclusive)

        // For receiving requests: Binding - Allocate - CreatePermission
        private AtomicLong ConsentRequestsReceived = new AtomicLong(); // Total count (retransmissions inclusive)

        private AtomicLong ConsentRequestsSent = new AtomicLong(); // Total count (retransmissions inclusive)
        private AtomicLong ConsentResponsesReceived = new AtomicLong(); // Total count (retransmissions inclusive)
        private AtomicLong ConsentResponsesSent = new AtomicLong(); // Total count (retransmissions inclusive)

        /// <summary>
        /// A unique ID of the candidate pair that can be used to reference it. On the wire, this value is required because round
        /// trip time is tracked separately for each candidate pair using transaction IDs, and a response has to come back with
        /// the same transaction ID as the original request used to track the round trip time that said request contributes to.
        /// </summary>
        public string Id
        {
            get
            {
                return _Id;
            }
        }

        /// <summary>
        /// This condition holds true for Relay candidates. Until we get our first set of CreatePermission responses from the
        /// TURN relay server, which may be due to a permission request, channel bind or send indication, this value will stay 
        /// true. Once the first response is received it switched to false.
        /// </summary>
        internal bool AwaitingOriginalRelayPermissions
        {
            get
            {
                return _AwaitingOriginalRelayPermissions;
            }

            set
            {
                // Uses the shared lock, so _Lock must already be assigned before this setter runs,
                // which is why the constructor sets it first.
                lock (_Lock)
                {
                    // Only a real change counts, so setting the same value twice never fires the
                    // event.
                    if (value != _AwaitingOriginalRelayPermissions)
                    {
                        _AwaitingOriginalRelayPermissions = value;

                        // Only the true-to-false transition notifies listeners; setting it to true
                        // (as the constructor does) is silent.
                        if (!value)
                        {
                            var obtainedPermissions = OnOriginalRelayPermissionsObtained;
                            if (obtainedPermissions != null)
                            {
                                obtainedPermissions(this);
                            }
                        }
                    }
                }
            }            
        }

        /// <summary>
        /// Invoked with this pair while the shared lock is held, from inside the
        /// AwaitingOriginalRelayPermissions setter.
        /// </summary>
        internal Action1<CandidatePair> OnOriginalRelayPermissionsObtained { get; set; }

        /// <summary>
        /// See draft Section 5.7 and 5.7.1.
        /// </summary>
        public Candidate Local
        {
            get
            {
                return _Local;
            }

            internal set
            {
                // Moves the state-change subscription from the old candidate to the new one, so a
                // replaced candidate can no longer fail this pair.
                if (_Local != value)
                {
                    if (_Local != null)
                    {
                        _Local.OnStateChange -= ProcessLocalCandidateStateChange;
                    }

                    _Local = value;

                    if (_Local != null)
                    {
                        // Removing before adding keeps the handler attached at most once, even if
                        // the candidate was already subscribed.
                        _Local.OnStateChange -= ProcessLocalCandidateStateChange;
                        _Local.OnStateChange += ProcessLocalCandidateStateChange;
                    }
                }
            }
        }

        /// <summary>
        /// See draft Section 5.7 and 5.7.1.
        /// </summary>
        public Candidate Remote
        {
            get
            {
                return _Remote;
            }

            internal set
            {
                // Only the remote candidate's priority changes are tracked; a change triggers a
                // recomputation of the pair priority.
                if (_Remote != value)
                {
                    if (_Remote != null)
                    {
                        _Remote.OnPriorityChange -= ProcessCandidatePriorityChange;
                    }

                    _Remote = value;

                    if (_Remote != null)
                    {
                        // The same remove-then-add pattern guarantees a single subscription.
                        _Remote.OnPriorityChange -= ProcessCandidatePriorityChange;
                        _Remote.OnPriorityChange += ProcessCandidatePriorityChange;
                    }
                }
            }
        }

        /// <summary>
        /// See draft Section 5.7.2 and 5.7.3.
        /// </summary>
        public long Priority
        {
            // Written by AssignPriority whenever LocalRole is set or the remote candidate's
            // priority changes.
            get;
            set;
        }

        /// <summary>
        /// See draft Section 5.7.3.
        /// </summary>
        public string Foundation
        {
            get
            {
                return CalculateFoundation(Local, Remote);
            }
        }

        public static string CalculateFoundation(Candidate local, Candidate remote)
        {
            // Plain concatenation, e.g. local "1" and remote "23" give "123". Both candidates must
            // be non-null.
            return local.Foundation + remote.Foundation;
        }

        internal bool UseCandidateReceived { get; set; }

        internal string RelatedValidPairId { get; set; }

        internal bool Nominated { get; set; }

        internal bool Valid { get; set; }

        internal int KeepAliveInterval { get; set; }

        /// <summary>
        /// The agent's role when this pair was created.
        /// </summary>
        public IceRole LocalRole
        {
            get
            {
                return _LocalRole;
            }
            internal set
            {
                _LocalRole = value;
                // The setter is the priority trigger, so assigning LocalRole always recomputes
                // Priority from the current candidates.
                AssignPriority(value);
            }
        }

        /// <summary>
        /// The keep alive timeout that is configured for this pair to adhere to when determining if keep alives have been missed.
        /// If a timeout has expired since the most recent keep-alive was received, the remote entity will conclude that a
        /// connectivty problem has occurred.
        /// </summary>
        internal int KeepAliveTimeout
        {
            get
            {
                return _KeepAliveTimeout;
            }
            set
            {
                _KeepAliveTimeout = value;
            }
        }

        internal int RelayConnectionTimeout
        {
            get
            {
                return _ConnectionTimeout;
            }
            set
            {
                // Zero or negative values are ignored, keeping the previous timeout (10000 by
                // default).
                if (value > 0)
                {
                    _ConnectionTimeout = value;
                }
            }
        }

        /// <summary>
        /// Error and candidate pair state are synchronized.
        /// </summary>
        public Error Error
        {
            get;
            private set;
        }

        /// <summary>
        /// Local and Remote must be assigned before LocalRole, because the role setter calls
        /// AssignPriority, which reads both candidates' priorities.
        /// </summary>
        internal CandidatePair(object lockObject, Candidate local, Candidate remote, IceParameters localParameters, IceParameters remoteParameters, IceRole localRole, long tieBreaker, Component component, TransactionManager manager)
        {
            // Assigned first because the AwaitingOriginalRelayPermissions setter used below locks
            // on it.
            _Lock = lockObject;

            Local = local;
            Remote = remote;
            _LocalParameters = localParameters;
            _RemoteParameters = remoteParameters;

            LocalRole = localRole; // Important. Triggers priority setting for candidate pair.
            _TieBreaker = tieBreaker;
            _Component = component;

            // Copies the remote ICE credentials onto the remote candidate, mutating the candidate
            // object passed in.
            Remote.Username = _RemoteParameters.UsernameFragment;
            Remote.Password = _RemoteParameters.Password;

            _TransactionManager = manager;

            _PermissionExpiresTimestamp = 0;
            // Only relayed local pairs wait for TURN permissions; other pairs leave the flag
            // false.
            if (local.Type == CandidateType.Relayed)
            {
                AwaitingOriginalRelayPermissions = true;
            }

            // Keep-alive responses are routed to the shared ProcessKeepAliveResponse, with the
            // active flag telling it how to compute RTT.
            OnKeepAliveActiveResponseReceived = ProcessKeepAliveResponseActive;
            OnKeepAlivePassiveResponseReceived = ProcessKeepAliveResponsePassive;
        }

        /// <summary>
        /// Returns a string version of the local and remote candidates.
        /// </summary>
        public override string ToString()
        {
            return ToString(Local, Remote);
        }

        /// <summary>
        /// Returns a string version of a pair of local and remote candidates.
        /// </summary>
        internal static string ToString(Candidate local, Candidate remote)
        {
            // A null candidate logs an error and yields an empty string rather than throwing.
            if (local != null && remote != null)
            {
                string localProtocol = (local.Protocol == ProtocolType.Udp) ? "UDP" : (local.Protocol == ProtocolType.Tcp) ? "TCP" : "Unknown";
                string remoteProtocol = (remote.Protocol == ProtocolType.Udp) ? "UDP" : (remote.Protocol == ProtocolType.Tcp) ? "TCP" : "Unknown";
                if (localProtocol != null && remoteProtocol != null)
                {
                    // Produces "local type (protocol) | remote type (protocol)". A protocol that
                    // is neither UDP nor TCP is shown as "Unknown".
                    return String.Format("{0} {2} ({4}) | {1} {3} ({5})", local.ToString(), remote.ToString(), local.Type.ToString(), remote.Type.ToString(), localProtocol, remoteProtocol);
                }

                return String.Format("{0} ({2}) | {1} ({3})", local.ToString(), remote.ToString(), local.Type.ToString(), remote.Type.ToString());
            }

            _Log.Error(String.Format("Invalid candidate pair passed ToString. {0}{1}", (local == null) ? "Local candidate was null. " : "", (remote == null) ? "Remote candidate was null." : ""));
            return "";
        }

        /// <summary>
        /// This algorithm determines equality against candidate pairs based on local and remote candidates.
        /// http://tools.ietf.org/html/draft-ietf-mmusic-ice-19#section-5.7.4 - Computing Candidate Pairs
        /// </summary>
        public override bool Equals(object obj)
        {
            // Identity is based on the local and remote candidates only, not on priority, state or
            // Id.
            CandidatePair pair = obj as CandidatePair;
            if (pair == null)
            {
                return false;
            }

            return Equals(pair.Local, pair.Remote);
        }

        /// <summary>
        /// This algorithm determines equality against the discrete local and remote candidate pair. It will fail if
        /// either the local or remote candidate is null.
        /// http://tools.ietf.org/html/draft-ietf-mmusic-ice-19#section-5.7.4 - Computing Candidate Pairs
        /// </summary>
        public bool Equals(Candidate local, Candidate remote)
        {
            // Calls Equals on the argument, so a null local or remote argument throws a
            // NullReferenceException.
            return local.Equals(Local) && remote.Equals(Remote);
        }

        public override int GetHashCode()
        {
            return base.GetHashCode();
        }

        /// <summary>
        /// For the controlling agent, the formula is
        ///
        ///Priority = (2^32)*(MIN(G,D)) + 2*(MAX(G,D)) + (G>D?1:0)
        ///
        /// where G is the priority for the candidate provided by the
        /// controlling agent and D is the priority for the candidate provided by
        /// the controlled agent.
        /// http://tools.ietf.org/html/draft-ietf-mmusic-ice-19#section-5.7.2 - Prioritizing candidates
        /// </summary>
        /// <param name="role"></param>
        public void AssignPriority(IceRole role)
        {
            long G, D;
            // G is always the controlling side's candidate priority and D the controlled side's,
            // so both agents compute the same pair priority.
            if (role == IceRole.Controlling)
            {
                G = Local.Priority;
                D = Remote.Priority;
            }
            else
            {
                G = Remote.Priority;
                D = Local.Priority;
            }

            // Example: G=10, D=20 gives 4294967296*10 + 2*20 + 0 = 42949673000. Swapping them to
            // G=20, D=10 adds 1 for G>D, giving 42949673001, so the two orders never tie.
            long tmp = 4294967296/*(long)Math.Pow(2, 32)*/ * MathAssistant.Min(G, D) + 2 * MathAssistant.Max(G, D) + (G > D ? 1 : 0);
            Priority = tmp;
        }

        /// <summary>
        /// Reassign the candidate pair priority if the local or remote candidate changes priority.
        /// </summary>
        private void ProcessCandidatePriorityChange(long value)
        {
            // Recomputes the priority before notifying, so OnPriorityChange listeners see the new
            // value when they re-sort pairs.
            AssignPriority(LocalRole);
            var priorityChange = OnPriorityChange;
            if (priorityChange != null)
            {
                priorityChange(this);
            }
        }

        /// <summary>
        /// Response handler for connectivity checks. It records the RTT sample and then forwards
        /// the response to OnStunResponse.
        /// </summary>
        private void ProcessStunResponse(SendRequestSuccessArgs args)
        {
            long now = Scheduler.GetCurrentTime();
            // A negative result means no usable sample, and the RTT fields are then left
            // untouched.
            int rtt = TransactionManager.CalculateInstantaneousRtt(true, args, true, now);
            if (rtt >= 0)
            {
                LastRoundTripTime = rtt;
                SmoothedRoundTripTime = TransactionManager.CalculateSmoothedRtt(rtt, SmoothedRoundTripTime);
            }

            var onStunResponse = OnStunResponse;
            if (onStunResponse != null)
            {
                onStunResponse(args);
            }
        }

        internal Action1<SendRequestSuccessArgs> OnStunResponse
        { get; set; }

        // http://tools.ietf.org/html/draft-ietf-mmusic-ice-19#section-8.3 - Updating states

        /// <summary>
        /// Manually fails the candidate pair, updating the state and triggering the OnStateChange as necessary.
        /// </summary>
        internal void Fail(Error error)
        {
            // Error is set before State so that OnStateChange handlers and the failure log already
            // see the cause.
            Error = error;
            State = CandidatePairState.Failed;
        }

        /// <summary>
        /// Failing is a permanent state that disallows any transition to other states. Closed is permanent as long as the agent 
        /// is closed, though number of sockets may keep dwindling as we close all the candidates for each pair etc.
        /// </summary>
        public CandidatePairState State
        {
            get
            {
                return _State;
            }

            set
            {
                lock (_Lock)
                {
                    if (_State != value)
                    {
                        // Failed and Closed are sinks: any later assignment, including Failed to
                        // Closed, is silently ignored.
                        if (_State == CandidatePairState.Failed || _State == CandidatePairState.Closed)
                        {
                            return; // Can't change from failed.
                        }

                        _State = value;

                        // Entering a terminal state tears down every scheduled transaction for the
                        // pair and unhooks candidate events, so no further callbacks can revive
                        // it.
                        if (_State == CandidatePairState.Failed || _State == CandidatePairState.Closed) // or the more permanent, Closed
                        {
                            CancelAssociatedTransactions();

                            if (_TransactionManager != null)
                            {
                                _TransactionManager.Remove(this);
                            }

                            // Detach events.
                            if (Local != null) Local.OnStateChange -= ProcessLocalCandidateStateChange;

                            if (Remote != null) Remote.OnPriorityChange -= ProcessCandidatePriorityChange;
                        }
                        else if (_State == CandidatePairState.Succeeded && _TransactionManager != null)
                        {
                            // On success, the pending connectivity-check item is removed so that
                            // no more check retransmissions are scheduled.
                            _TransactionManager.Remove(_ConnectivityCheckScheduledItem, this);
                        }

                        // Listeners run while the shared lock is held, after the teardown above
                        // has already happened.
                        var stateChange = OnStateChange;
                        if (stateChange != null)
                        {
                            stateChange(this);
                        }

                        // Logs only on entry to Failed, including the error message when one was
                        // recorded.
                        if (_State == CandidatePairState.Failed && _Log.IsDebugEnabled)
                        {
                            var err = Error;
                            if (err != null)
                            {
                                _Log.Verbose(String.Format("Candidate Pair {0} failed: {1}", this.ToString(), err.Message));
                            }
                            else
                            {
                                _Log.Verbose(String.Format("Candidate Pair {0} failed.", this.ToString()));
                            }
                        }
                    }
                }
            }
        }

        private void ProcessLocalCandidateStateChange(LocalCandidateState state, Error error)
        {
            lock (_Lock)
            {
                // A failed local candidate fails the pair with the candidate's own error.
                if (state == LocalCandidateState.Failed)
                {
                    Fail(error);
                    return;
                }
                else if (state == LocalCandidateState.Closed)
                {
                    // A candidate that closes under a still-live pair is treated as an internal
                    // error and fails the pair. Once the pair is already terminal, the close is
                    // ignored, and states other than Failed and Closed do nothing.
                    if (State != CandidatePairState.Closed && State != CandidatePairState.Failed) // If everything else within agent has been shut down, tear down pair
                    {
                        Fail(new Error(ErrorCode.ConnectionInternalError, "Candidate Pair not in Closed or Failed state when Candidate transitions to Closed state."));
                    }
                    return;
                }
            }  
        }

        // All logic to kick off after connection has been setup - notice that Validation won't occur until nomination or selection of a valid pair.
        public bool StartPermissionRequests()
        {
            lock (_Lock)
            {
                // Runs at most once per relayed pair: it is skipped when a refresh item already
                // exists or when the local candidate is not relayed.
                if ((Local.Type == CandidateType.Relayed) && _RelayPermissionsRefreshScheduledItem == null)
                {
                    // The flag must be set first, because SchedulePermissionExtension creates its
                    // scheduled item only while it is true.
                    _RelayPermissionsActive = true;
                    SchedulePermissionExtension(0);
                    return true;
                }
                return false;
            }
        }

        internal ScheduledItem StopCandidatePair { get; set; }
        
        /// <summary>
        /// Stop the pair and halt further connectivity checks.
        /// </summary>
        public void Stop()
        {
            // Clears the stored StopCandidatePair item before closing. The Closed transition then
            // cancels all transactions through the State setter.
            lock (_Lock)
            {
                StopCandidatePair = null;
                if (State != CandidatePairState.Failed && State != CandidatePairState.Closed)
                {
                    State = CandidatePairState.Closed;
                }
            }
        }
        
        private void CancelAssociatedTransactions()
        {
            // Permission refreshes exist only for relayed local candidates, so only those pairs
            // have a refresh item to remove.
            if (Local.Type == CandidateType.Relayed)
            {
                lock (_Lock)
                {
                    _RelayPermissionsActive = false;
                    if (_TransactionManager != null)
                    {
                        _TransactionManager.Remove(_RelayPermissionsRefreshScheduledItem, this);
                    }
                    _RelayPermissionsRefreshScheduledItem = null;
                }
            }
            // Clearing _KeepAliveActive also stops an in-flight DispatchActiveKeepAlive from
            // chaining a new item.
            lock (_Lock)
            {
                _KeepAliveActive = false;
                if (_TransactionManager != null)
                {
                    _TransactionManager.Remove(_KeepAliveScheduledItem, this);
                }
                _KeepAliveScheduledItem = null;
            }          
            // Marks the check's send arguments as cancelled instead of removing the item. The next
            // send or timeout callback sees the flag and cleans up.
            CancelConnectivityCheck();
        }

        public Action1<CandidatePair> OnStateChange { get; set; }

        internal void BypassConnectivityChecks()
        {
            // Jumps straight to Succeeded without sending any check. The State setter still
            // removes the connectivity-check item, if one exists.
            State = CandidatePairState.Succeeded;
        }
        
        internal void CheckForConnectivity()
        {
            // Only a Waiting pair is checked, so repeated calls, or calls on a terminal pair, do
            // nothing.
            if (State != CandidatePairState.Waiting)
            {
                return;
            }
            // Moving to InProgress before sending makes a concurrent second call return early.
            State = CandidatePairState.InProgress;

            VALMEBEX.IceLink.Stun.BindingRequest request = CreateBindingRequest();
            TransportAddress turnServerAddress = null;
            // For a relayed local candidate, the check is sent through its TURN server rather than
            // directly.
            if (Local.Type == CandidateType.Relayed)
            {
                turnServerAddress = ((LocalRelayedCandidate)Local).TurnServer;
            }

            var remoteAddress = new TransportAddress(Remote.IPAddress, Remote.Port);
            var sendArgs = new SendMessageArgs(request, remoteAddress)
            {
                TurnRelay = turnServerAddress,
                CandidatePairId = Id,
                OnResponse = ProcessStunResponse,
                OnFailure = ProcessConnectivityCheckExecutionFailure,
            };

            // The whole check, retransmissions included, must succeed within
            // RelayConnectionTimeout (10000 by default), after which ConnectivityCheckTimedout
            // runs.
            var lifetime = RelayConnectionTimeout; 
            // UDP checks get a delay of 100 and no interval; other protocols get an interval of 1
            // and no delay. Both double on each retry through IntervalBackoffMultiplier.
            var delay = Local.Protocol == ProtocolType.Udp ? 100 : ScheduledItem.Unset;
            var interval = Local.Protocol == ProtocolType.Udp ? ScheduledItem.Unset : 1;
            _ConnectivityCheckScheduledItem = new ScheduledItem(SendConnectivityCheck, 0, delay, lifetime, interval)
            {
                State = sendArgs,
                IntervalBackoffMultiplier = 2.0f,
                TimeoutCallback = ConnectivityCheckTimedout,
                RecordDetailedInvocationTimes = true
            };

            if (verboseDebugMessages)
            {
                _Log.Debug(String.Format("Checking candidate pair {0} for connectivity.", this.ToString()));
            }

            // Registering with the transaction manager is what actually schedules
            // SendConnectivityCheck.
            _TransactionManager.AddTransaction(_ConnectivityCheckScheduledItem, this);
        }

        private void ProcessConnectivityCheckExecutionFailure(SendRequestFailureArgs e)
        {
            Error err = e.Error;
            lock (_Lock)
            {
                string errorDescription = (err != null) ? err.GetDescription() : "";
                string message = String.Format("Connectivity check failed from {0} to {1}: {2}",
                    Local.TransportAddress.ToString(), Remote.TransportAddress.ToString(), errorDescription);
                // Any send failure reported by the transport fails the pair, with the local and
                // remote addresses in the message.
                Fail(new Error(ErrorCode.IceConnectivityCheckFailed, message));
            }
        }

        private void ConnectivityCheckTimedout(ScheduledItem item)
        {
            SendMessageArgs sendMessageArgs = (SendMessageArgs)item.State;
            lock (_Lock)
            {
                // Spec does not require failure of pair on connectivity check failure
                if (State != CandidatePairState.Succeeded)
                {
                    // A timed-out check is always dropped from the manager unless the pair already
                    // succeeded. The pair is failed only when the check was not cancelled on
                    // purpose.
                    _TransactionManager.Remove(item, this);
                    if (!sendMessageArgs.Cancelled)
                    {
                        Fail(new Error(ErrorCode.IceConnectivityCheckFailed, String.Format("Connectivity check failed from {0} to {1}.", Local.TransportAddress.ToString(), Remote.TransportAddress.ToString())));
                    }
                }
            }
        }

        /// <summary>
        /// Called by the scheduler for each send and retransmission of a connectivity check.
        /// </summary>
        private void SendConnectivityCheck(ScheduledItem item)
        {
            SendMessageArgs sendMessageArgs = (SendMessageArgs)item.State;

            // Stops sending once the check is cancelled or the pair has succeeded, and removes the
            // item instead.
            if (!sendMessageArgs.Cancelled && State != CandidatePairState.Succeeded)
            {
                try
                {
                    Local.SendStunAndInsertAttemptMessage(item);
                }
                catch (Exception)
                {
                }
            }
            else
            {
                _TransactionManager.Remove(item, this);
            }
        }

        /// <summary>
        /// Reads the field once into a local, so a concurrent reassignment cannot turn it null
        /// between the check and the use.
        /// </summary>
        public void CancelConnectivityCheck()
        {
            ScheduledItem _tmp = _ConnectivityCheckScheduledItem;
            if (_tmp != null)
            {
                ((SendMessageArgs)_tmp.State).CancelTransaction();
            }
        }

        public void Send(DataBuffer buffer)
        {
            // Data is sent only on a Succeeded pair; in every other state the buffer is dropped
            // silently.
            if (State == CandidatePairState.Succeeded)
            {
                Candidate local = Local;
                if (local == null)
                {
                    return;
                }

                // Bytes are counted before the send, so a failed send still appears in BytesSent.
                BytesSent.Add(buffer.Length);
                Error error = local.Send(buffer, Remote);
                if (error != null)
                {
                    // Only these two error codes fail the pair; any other send error is ignored.
                    if (error.Code == ErrorCode.IPProtocolMismatch ||
                        error.Code == ErrorCode.SocketSendError)
                    {
                        Fail(error);
                    }
                }
            }
        }

        public void NotifyDataReceived(DataBuffer buffer)
        {
            // A null buffer adds no bytes but still counts as activity and refreshes the received
            // timestamp.
            if (buffer != null)
            {
                BytesReceived.Add(buffer.Length);
            }
            ReceivedSomething();
        }

        internal void ReceivedSomething()
        {
            lock (_Lock)
            {
                _LastReceivedSomethingTimestamp = Scheduler.GetCurrentTime();
                // Any inbound traffic restores a pair that VerifyConnectivity had marked
                // ConnectivityLost.
                if (State == CandidatePairState.ConnectivityLost)
                {
                    _Log.Debug(String.Format("Candidate pair {0} regained connectivity.", this.ToString()));
                    State = CandidatePairState.Succeeded;
                }
            }
        }
        
        /// <summary>
        /// Timeout callback for the CreatePermission item: the relay never answered within
        /// RelayConnectionTimeout, so the pair fails.
        /// </summary>
        private void ProcessPermissionTimedout(ScheduledItem item)
        {
            string message = String.Format("CreatePermission request failed for {0} after several attempts. Relay server did not respond.", ToString());
            lock (_Lock)
            {
                if (_RelayPermissionsActive && _Log.IsWarnEnabled)
                {
                    _Log.Error(message);
                }

                Fail(new Error(ErrorCode.IceCreatePermissionTimeout, new Exception(message)));
            }
        }

        private void TriggerPermissionExtension(ScheduledItem item)
        {
            lock (_Lock)
            {
                // Sends nothing after teardown has cleared _RelayPermissionsActive, even if the
                // scheduler still fires.
                if (_RelayPermissionsActive)
                {
                    Local.SendStunAndInsertAttemptMessage(item);
                }
            }
        }

        /// <summary>
        /// The delay is 0 for the first request and 240000 after a success, i.e. 60000 before the
        /// 300000 expiry that is recorded on success.
        /// </summary>
        private void SchedulePermissionExtension(int delay)
        {
            var relayedCandidate = (LocalRelayedCandidate)Local;
            // The permission is requested for the remote candidate's IP address and sent to the
            // local candidate's TURN server.
            var request = relayedCandidate.GeneratePermissionRequest(Remote.IPAddress);
            var turnServerAddress = relayedCandidate.TurnServer;
            var sendArgs = new SendMessageArgs(request, turnServerAddress)
            {
                CandidatePairId = Id,
                OnResponse = ProcessPermissionExtensionResponse,
                OnFailure = CreatePermissionFailure,
            };
            // Same retry shape as connectivity checks: UDP waits 100 between retries, other
            // protocols use interval 1, and both back off by a factor of 2.
            var interval = Local.Protocol == ProtocolType.Udp ? ScheduledItem.Unset : 1;
            var delayP = Local.Protocol == ProtocolType.Udp ? 100 : ScheduledItem.Unset;
            lock (_Lock)
            {
                // If teardown has already cleared the flag, no new item is created, so a late
                // response cannot restart refreshes.
                if (_RelayPermissionsActive)
                {
                    _RelayPermissionsRefreshScheduledItem = new ScheduledItem(TriggerPermissionExtension, delay, delayP, RelayConnectionTimeout, interval)
                    {
                        State = sendArgs,
                        IntervalBackoffMultiplier = 2.0f,
                        TimeoutCallback = ProcessPermissionTimedout,
                        RecordDetailedInvocationTimes = true
                    };
                    _TransactionManager.AddTransaction(_RelayPermissionsRefreshScheduledItem, this);
                }
            }
        }

        private void ProcessPermissionExtensionResponse(SendRequestSuccessArgs e)
        {
            Error error = null;
            lock (_Lock)
            {
                if (_RelayPermissionsActive)
                {
                    // Other response types addressed to this handler are ignored.
                    if (!(e.Response is VALMEBEX.IceLink.Stun.Turn.CreatePermissionResponse))
                    {
                        return;
                    }

                    ScheduledItem originalItem = e.Item;
                    SendMessageArgs originalSendMessageArgs = (SendMessageArgs)originalItem.State;

                    long timestamp = Scheduler.GetCurrentTime();
                    // The time left in the original request's lifetime. Example: a lifetime of
                    // 10000 that started at 5000, checked at 12000, leaves 3000.
                    int remainingTime = (int)(originalItem.InvocationLifetimeLimit + originalItem.OriginalInvocationTime - timestamp);

                    // Validation runs against the original request. The current refresh item is
                    // then removed, whether or not validation passed.
                    Error validationError = DatagramSocketManager.ValidateResponse(originalSendMessageArgs, e.Response, e.RemoteAddress);
                    _TransactionManager.Remove(_RelayPermissionsRefreshScheduledItem, this);

                    // Calculate the RTT and update it in the related Relay Server Candidate
                    int derivedRoundTripTime = TransactionManager.CalculateInstantaneousRtt(true, e, true, timestamp);
                    // Relay RTT samples are stored on the relayed local candidate, not on the
                    // pair's own RTT fields.
                    if (derivedRoundTripTime >= 0)
                    {
                        ((LocalRelayedCandidate)Local).LastRelayServerRoundTripTime = derivedRoundTripTime;
                        ((LocalRelayedCandidate)Local).SmoothedRelayServerRoundTripTime = TransactionManager.CalculateSmoothedRtt(derivedRoundTripTime, ((LocalRelayedCandidate)Local).SmoothedRelayServerRoundTripTime);
                    }

                    if (validationError == null)
                    {
                        // Success extending permissions
                        _PermissionExpiresTimestamp = Scheduler.GetCurrentTime() + 300000;
                        // The first success clears the flag, which fires
                        // OnOriginalRelayPermissionsObtained exactly once.
                        if (AwaitingOriginalRelayPermissions)
                        {
                            AwaitingOriginalRelayPermissions = false;
                        }
                        // Chains the next refresh, so permissions keep renewing until teardown.
                        SchedulePermissionExtension(240000);
                    }
                    else
                    {
                        // A stale nonce is fixed in place: the new nonce is stored on the
                        // candidate and written into the pending request before it is retried.
                        if (validationError.Code == ErrorCode.StunStaleNonce)
                        {
                            // Response by itself is enough. Just update the nonce and re-use the previously scheduled interval.
                            StaleNonceError staleNonceError = (StaleNonceError)validationError;
                            ((LocalRelayedCandidate)Local).Nonce = staleNonceError.Nonce.Value;
                            ((SendMessageArgs)originalItem.State).Message.SetNonce(staleNonceError.Nonce);
                        }
                        else if (validationError.Code == ErrorCode.StunServerError)
                        {
                            // nothing
                        }
                        else
                        {
                            string oopsMessage = String.Format("CreatePermission request failed for {0}. {1}", ToString(), validationError.GetDescription());
                            error = new Error(ErrorCode.IceCreatePermissionError, new Exception(oopsMessage));
                        }

                        // Any validation failure, including a server error, is retried immediately
                        // with only the remaining lifetime. An error from the final branch above
                        // is still kept and fails the pair after the lock block.
                        if (remainingTime > 0)
                        {
                            originalItem.InvocationLifetimeLimit = remainingTime;
                            originalItem.Delay = 0;
                            _TransactionManager.AddTransaction(originalItem, this);
                        }
                        else
                        {
                            // No time left: the failure becomes a permission timeout, replacing
                            // any earlier error.
                            string message = String.Format("CreatePermission request failed for {0} after several attempts. {1}", ToString(), validationError.GetDescription());
                            error = new Error(ErrorCode.IceCreatePermissionTimeout, new Exception(message));
                        }
                    }
                }
            }

            // The failure is applied after leaving the lock block; Fail takes the lock again
            // through the State setter.
            if (error != null)
            {
                Fail(error);
            }
        }

        /// <summary>
        /// Transport-level failure of a CreatePermission send. It always fails the pair, even when
        /// refreshes are no longer active.
        /// </summary>
        private void CreatePermissionFailure(SendRequestFailureArgs e)
        {
            Error err = e.Error;
            lock (_Lock)
            {
                if (_RelayPermissionsActive)
                {
                    string errorDescription = (err != null) ? err.GetDescription() : "";
                    string message = String.Format("CreatePermission request failed for {0}. {1}", ToString(), errorDescription);
                    if (_Log.IsWarnEnabled)
                    {
                        _Log.Error(message);
                    }
                }

                // Same effect as Fail: the error is stored before the state change so that
                // handlers can read it.
                Error = err;
                State = CandidatePairState.Failed;
            }
        }

        // Spec: http://tools.ietf.org/html/draft-ietf-mmusic-ice-19#section-10 - (Keep alive description)
        public bool MaybeStartKeepAlives()
        {
            lock (_Lock)
            {
                // Only the first call creates the chain of keep-alive items. Later calls return
                // false until teardown clears the item.
                if (_KeepAliveScheduledItem == null)
                {
                    _KeepAliveActive = true;
                    _KeepAliveScheduledItem = CreateKeepAliveScheduledItem();
                    if (_TransactionManager != null)
                    {
                        _TransactionManager.AddTransaction(_KeepAliveScheduledItem, this);
                    }

                    return true;
                }
            }
            return false;
        }
        /// <summary>
        /// Message targeted at a NAT port that is expecting a binding request from a remote client.
        /// </summary>
        internal void SendPassiveKeepAlive()
        {
            if (State == CandidatePairState.Failed || State == CandidatePairState.Closed)
            {
                return;
            }

            long now = Scheduler.GetCurrentTime();
            DoSendPassiveKeepAlive(now);
        }

        /// <summary>
        /// Sends one passive keep-alive immediately, with no retries. The transaction is registered
        /// before the send, and ProcessKeepAliveResponse later removes it by the response's
        /// transaction ID.
        /// </summary>
        internal void DoSendPassiveKeepAlive(long currentTime)
        {
            SendMessageArgs sendArgs = PrepareBindingRequestContext(
                Local, _LocalParameters, Remote, _RemoteParameters, _Component, _LocalRole, _TieBreaker, Id,
                OnKeepAlivePassiveResponseReceived, ProcessKeepAliveExecutionFailure);

            // Both passive and active keep-alives count toward RequestsSent.
            RequestsSent.Add(1);
            if (_TransactionManager != null)
            {
                _TransactionManager.AddTransaction(sendArgs, this);
            }
            Local.SendStunMessage(sendArgs);
        }

        private ScheduledItem CreateKeepAliveScheduledItem()
        {
            SendMessageArgs sendArgs = PrepareBindingRequestContext(
                Local, _LocalParameters, Remote, _RemoteParameters, _Component, _LocalRole, _TieBreaker, Id,
                OnKeepAliveActiveResponseReceived, ProcessKeepAliveExecutionFailure);

            // All derived values scale with KeepAliveInterval: for example, an interval of 100
            // gives remoteTimeout 2000 and delay 500.
            var interval = KeepAliveInterval;
            var remoteTimeout = interval * 20; // Spec limit of 15s is too harsh in practice. KeepAliveInterval * 20 ~ 2 minutes
            var delay = interval * 5;
            // A fresh item is built per keep-alive; DispatchActiveKeepAlive creates the next one
            // after each send.
            return new ScheduledItem(DispatchActiveKeepAlive, interval, remoteTimeout, delay, ScheduledItem.Unset)
            {
                TimeoutCallback = DeleteKeepAliveScheduledItem,
                State = sendArgs
            };
        }

        /// <summary>
        /// The timeout callback only removes the item from the manager and does not fail the pair.
        /// </summary>
        private void DeleteKeepAliveScheduledItem(ScheduledItem item)
        {
            lock (_Lock)
            {
                _TransactionManager.Remove(item, this);
            }
        }

        // Note this is used by the ice agent as well.
        internal static SendMessageArgs PrepareBindingRequestContext(Candidate localCandiate, IceParameters localParameters, Candidate remoteCandiate, IceParameters remoteParameters,
            Component component, IceRole role, long tieBreaker, string id, Action1<SendRequestSuccessArgs> keepAliveResponseListener, Action1<SendRequestFailureArgs> keepAliveFailureListener)
        {
            // Retransmissions always occur from local socket.
            VALMEBEX.IceLink.Stun.BindingRequest request = CreateBindingRequest(localCandiate, localParameters, remoteParameters, component, role, tieBreaker);
            // Relayed local candidates send binding requests through their TURN server.
            TransportAddress turnServerAddress = null;
            if (localCandiate.Type == CandidateType.Relayed)
            {
                turnServerAddress = ((LocalRelayedCandidate)localCandiate).TurnServer;
            }

            // Addressed to the remote candidate's IP and port, with the caller's response and
            // failure handlers attached.
            return new SendMessageArgs(request, new TransportAddress(remoteCandiate.IPAddress, remoteCandiate.Port))
            {
                TurnRelay = turnServerAddress,
                CandidatePairId = id,
                OnResponse = keepAliveResponseListener,
                OnFailure = keepAliveFailureListener
            };
        }

        public VALMEBEX.IceLink.Stun.BindingRequest CreateBindingRequest()
        {
            return CreateBindingRequest(Local, _LocalParameters, _RemoteParameters, _Component, _LocalRole, _TieBreaker);
        }

        /// <summary>
        /// Returns null, with a warning, when the remote username fragment or password is missing;
        /// callers get no request in that case.
        /// </summary>
        internal static VALMEBEX.IceLink.Stun.BindingRequest CreateBindingRequest(Candidate localCandidate, IceParameters localParameters, IceParameters remoteParameters, Component component, IceRole localRole, long tieBreaker)
        {
            if (remoteParameters.UsernameFragment == null || remoteParameters.Password == null)
            {
                if (remoteParameters.UsernameFragment == null && remoteParameters.Password == null)
                {
                    _Log.Warn("Could not create binding request. Remote candidate username and password were null.");
                }
                else if (remoteParameters.UsernameFragment == null)
                {
                    _Log.Warn("Could not create binding request. Remote candidate username was null.");
                }
                else{
                    _Log.Warn("Could not create binding request. Remote candidate password was null.");
                }
                return null;
            }

            // The USERNAME built below joins the remote and local fragments with a colon, e.g.
            // "rUfr" and "lUfr" give "rUfr:lUfr".
            VALMEBEX.IceLink.Stun.BindingRequest request = new VALMEBEX.IceLink.Stun.BindingRequest();

            //http://tools.ietf.org/html/draft-ietf-mmusic-ice-19#section-5.2
            //        The USERNAME attribute serves the same role within connectivity checks as it does within the STUN
            //        usage, however the attribute value is now constructed from a
            //        concatenation of the remote username fragment and the local username fragment.  In a request(i.e., not in a response), the RFC 5389 USERNAME attribute MUST be
            //        sent.  The content of the USERNAME attribute is derived from the
            //        ice - ufrag attribute received from the peer.
            request.SetUsername(new UsernameAttribute(string.Format("{0}:{1}", remoteParameters.UsernameFragment, localParameters.UsernameFragment)));

            // The tie-breaker travels in ICE-CONTROLLING or ICE-CONTROLLED so that the peer can
            // resolve role conflicts.
            if (localRole == IceRole.Controlling)
            {
                request.SetIceControlling(new ControllingAttribute(tieBreaker));
                // A controlling agent adds USE-CANDIDATE to every check it builds, so each
                // successful check nominates its pair.
                request.SetUseCandidate(new UseCandidateAttribute()); // triggers candidate selection.
            }
            else
            {
                // A controlled agent never adds USE-CANDIDATE.
                request.SetIceControlled(new ControlledAttribute(tieBreaker));
            }

            // PRIORITY should be peer reflexive candidate http://tools.ietf.org/html/draft-ietf-mmusic-ice-19#page-29
            int localPreferenceForPriority = Candidate.CalculateLocalPreference(localCandidate.Type, localCandidate.Priority, component, localCandidate.RelayProtocol);
            // PRIORITY is computed as if the local candidate were peer-reflexive, while keeping
            // the local preference derived from its real type, priority and relay protocol.
            request.SetPriority(new PriorityAttribute(Candidate.CalculatePriority(CandidateType.PeerReflexive, localPreferenceForPriority, component, localCandidate.RelayProtocol)));

            // MESSAGE-INTEGRITY is keyed from the remote password with a short-term key, so only a
            // peer that knows that password can validate it.
            request.SetMessageIntegrity(new MessageIntegrityAttribute(VALMEBEX.IceLink.Stun.Utility.CreateShortTermKey(remoteParameters.Password)));
            // FINGERPRINT is set after MESSAGE-INTEGRITY, matching STUN's required attribute
            // order.
            request.SetFingerprint(new FingerprintAttribute());
            return request;
        }

        private void ProcessKeepAliveResponseActive(SendRequestSuccessArgs args)
        {
            ProcessKeepAliveResponse(args, true);
        }

        private void ProcessKeepAliveResponsePassive(SendRequestSuccessArgs args)
        {
            ProcessKeepAliveResponse(args, false);
        }

        /// <summary>
        /// A keep-alive response counts as received traffic, so it can restore a ConnectivityLost
        /// pair.
        /// </summary>
        private void ProcessKeepAliveResponse(SendRequestSuccessArgs args, bool active)
        {
            ReceivedSomething();
            // The transaction is looked up by the Base64 form of the response's transaction ID, so
            // it must match the key used when the request was registered.
            string outgoingTransactionId = Base64.EncodeBuffer(args.Response.TransactionId);
            _TransactionManager.Remove(outgoingTransactionId, this);
            long now = Scheduler.GetCurrentTime();
            // The active flag is passed through to the RTT calculation to distinguish scheduled
            // keep-alives from passive ones.
            int rtt = TransactionManager.CalculateInstantaneousRtt(active, args, false, now);
            if (rtt >= 0)
            {
                LastRoundTripTime = rtt;
                SmoothedRoundTripTime = TransactionManager.CalculateSmoothedRtt(rtt, SmoothedRoundTripTime);
            }
        }
        
        private void ProcessKeepAliveExecutionFailure(SendRequestFailureArgs args)
        {
            Error error = args.Error;
            string errorDescription = (error != null) ? error.GetDescription() : "";
            lock (_Lock)
            {
                // Fails the pair unless it has already failed. A Closed pair ignores the failure
                // through the State setter.
                if (_State != CandidatePairState.Failed)
                {
                    string message = String.Format("KeepAlive request failed for {0}. {1}", ToString(), errorDescription);
                    error = new Error(ErrorCode.IceConnectivityCheckFailed, message);
                    Fail(error);
                }
            }
        }

        internal void VerifyConnectivity()
        {
            lock (_Lock)
            {
                long _Now = Scheduler.GetCurrentTime();
                // The first verification without any received data starts the silence clock at the
                // current time instead of failing immediately.
                if (_LastReceivedSomethingTimestamp == ScheduledItem.Unset)
                {
                    ReceivedSomething();
                }

                // Example: KeepAliveTimeout 3000 and KeepAliveInterval 2500 allow max(3000, 3500)
                // = 3500. If data was last seen at 10000, a check at 13600 marks the pair
                // ConnectivityLost.
                if (State == CandidatePairState.Succeeded && _Now > (_LastReceivedSomethingTimestamp + Math.Max(KeepAliveTimeout, KeepAliveInterval + 1000)))
                {
                    _Log.Debug(String.Format("Candidate pair {0} lost connectivity.", this.ToString()));
                    State = CandidatePairState.ConnectivityLost;
                }
            }
        }

        /// <summary>
        /// The scheduler calls this per keep-alive item. Each call verifies liveness first, then
        /// sends one binding request and schedules its successor.
        /// </summary>
        private void DispatchActiveKeepAlive(ScheduledItem item)
        {
            lock (_Lock)
            {
                // The check runs even when keep-alives have stopped, so a dead pair is still
                // noticed on the next dispatch.
                VerifyConnectivity();

                if (_KeepAliveActive)
                {
                    try
                    {
                        RequestsSent.Add(1);
                        Local.SendStunMessage(item);
                    }
                    catch (Exception e)
                    {
                        Log.Warn("Error while sending ICE Keep-alive.", e);
                    }

                    // Chaining happens even if the send threw, so one send error does not end the
                    // keep-alive cycle.
                    _KeepAliveScheduledItem = CreateKeepAliveScheduledItem();
                    _TransactionManager.AddTransaction(_KeepAliveScheduledItem, this);
                }
            }
        }

        /// <summary>
        /// The running sum of every LastRoundTripTime sample assigned.
        /// </summary>
        public int TotalRoundTripTime { get; internal set; }

        public int LastRoundTripTime
        {
            get
            {
                return _LastRoundTripTime;
            }
            set
            {
                // Each assignment adds to the total: samples 40 then 60 leave Last at 60 and Total
                // at 100.
                TotalRoundTripTime += value;
                _LastRoundTripTime = value;
            }
        }

        public int SmoothedRoundTripTime
        {
            get
            {
                return _SmoothedRoundTripTime;
            }
            set
            {
                _SmoothedRoundTripTime = value;
            }
        }

        /// <summary>
        /// Builds a fresh snapshot on each call, with counters read from their atomic values and a
        /// UTC timestamp.
        /// </summary>
        public CandidatePairStats GetStats(string transportId)
        {
            CandidatePairStats candidatePairStats = new CandidatePairStats();
            candidatePairStats.Id = Id;
            candidatePairStats.Timestamp = DateTime.UtcNow;
            candidatePairStats.LocalCandidateId = Local.Id;
            candidatePairStats.RemoteCandidateId = Remote.Id;
            candidatePairStats.Nominated = Nominated;
            candidatePairStats.Priority = Priority;
            // The cast maps enum members by numeric value, so the internal and public
            // CandidatePairState enums must keep matching values.
            candidatePairStats.State = (VALMEBEX.IceLink.CandidatePairState)State;
            candidatePairStats.TransportId = transportId;
            candidatePairStats.TotalRoundTripTime = TotalRoundTripTime;
            candidatePairStats.CurrentRoundTripTime = LastRoundTripTime;
            candidatePairStats.BytesSent = BytesSent.Value;
            candidatePairStats.BytesReceived = BytesReceived.Value;
            candidatePairStats.ResponsesReceived = ResponsesReceived.Value;
            candidatePairStats.RequestsSent = RequestsSent.Value;
            return candidatePairStats;

        }
    }
}
