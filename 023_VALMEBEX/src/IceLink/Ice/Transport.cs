using System;
using System.Collections.Generic;
using System.Net.Sockets;
using System.Threading;
using VALMEBEX.IceLink.Stun.Ice;
using VALMEBEX.IceLink.Stun;

namespace VALMEBEX.IceLink.Ice
{
    internal class Transport : VALMEBEX.IceLink.Transport // of rtp or rtcp or ...
    {
#region .NET-specific public declarations

        /// <summary>
        /// Unique identifier of this ICE transport for the purposes of logging.
        /// </summary>
        public string Id { get; private set; }

        //---------------------------------------------------------------------------
        // public properties
        //---------------------------------------------------------------------------
        public Component Component { get { return _Component; } }

        public Gatherer Gatherer { get { return _Gatherer; } }

        public IceParameters RemoteParameters { get { return _RemoteParameters; } }

        public IceRole Role
        {
            get
            {
                lock (_Lock)
                {
                    return _Role;
                }
            }
            private set
            {
                lock (_Lock)
                {
                    if (value != _Role)
                    {
                        _Role = value;
                        // Every existing pair must learn the new role and recompute its priority,
                        // because pair priority depends on which side is controlling; skipping
                        // this leaves stale priorities and a wrong nominated order.
                        foreach (CandidatePair candidatePair in _CheckList.CandidatePairs)
                        {
                            candidatePair.LocalRole = _Role;
                            candidatePair.AssignPriority(_Role);
                        }
                    }
                }
            }
        }

        public Candidate[] RemoteCandidates { get { lock (_Lock) { return _RemoteCandidates.ToArray(); } } }

        internal TransportOptions Options { get; set; }

        public int LastRoundTripTime
        {
            get
            {
                CandidatePair candidatePair = ActiveCandidatePair;
                // -1 signals that there is no active pair; callers must treat negative values as
                // unknown rather than as a time.
                return (candidatePair != null ? candidatePair.LastRoundTripTime : -1);
            }
        }

        public int SmoothedRoundTripTime
        {
            get
            {
                CandidatePair candidatePair = ActiveCandidatePair;
                return (candidatePair != null ? candidatePair.SmoothedRoundTripTime : -1);
            }
        }

        public int LastRelayServerRoundTripTime
        {
            get
            {
                int rtt = -1;
                CandidatePair candidatePair = ActiveCandidatePair;
                if (candidatePair != null)
                {
                    // Only a relayed local candidate has a relay-server round trip; for any other
                    // pair type, or with no active pair, the result stays -1.
                    if (candidatePair.Local.Type == CandidateType.Relayed)
                    {
                        LocalRelayedCandidate local = ((LocalRelayedCandidate)candidatePair.Local);
                        rtt = local.LastRelayServerRoundTripTime;
                    }
                }
                return rtt;
            }
        }

        public int SmoothedRelayServerRoundTripTime
        {
            get
            {
                int rtt = -1;
                CandidatePair candidatePair = ActiveCandidatePair;
                if (candidatePair != null)
                {
                    if (candidatePair.Local.Type == CandidateType.Relayed)
                    {
                        LocalRelayedCandidate local = ((LocalRelayedCandidate)candidatePair.Local);
                        rtt = local.SmoothedRelayServerRoundTripTime;
                    }
                }
                return rtt;
            }
        }

        public override int RoundTripTime
        {
            get { return SmoothedRoundTripTime; }
        }

        private IceRole _Role = IceRole.Controlling;

        private List<Candidate> _RemoteCandidates = new List<Candidate>();

        private List<Candidate> _LocalCandidates = new List<Candidate>();

        internal CandidatePair ActiveCandidatePair
        {
            get
            {
                return _ActiveCandidatePair;
            }
            private set
            {
                DoSetActiveCandidatePair(value);
            }
        }

        /// <summary>
        /// Returns false only when a non-null pair is rejected; true covers both a real change and
        /// a no-op assignment. Setting null moves the transport to Disconnected only if a pair was
        /// active, which starts the dead-stream timer.
        /// </summary>
        private bool DoSetActiveCandidatePair(CandidatePair value)
        {
            bool changed = false;
            lock (_Lock)
            {
                if (value == null)
                {
                    if (_ActiveCandidatePair != null)
                    {
                        _ActiveCandidatePair = null;
                        State = TransportState.Disconnected;
                    }
                }
                else
                {
                    // A pair scheduled to stop after a delay is rescued here: its pending stop is
                    // cancelled before it becomes active, so a pair that regains priority is not
                    // stopped five seconds later.
                    ScheduledItem stopCandidatePair = value.StopCandidatePair;
                    if (stopCandidatePair != null)
                    {
                        _Scheduler.Remove(stopCandidatePair);
                        value.StopCandidatePair = null;
                    }

                    // In ICE-bypass mode the pair has never been checked, so its state cannot be
                    // used to reject it; only with ICE are closed, failed or dead relay pairs
                    // refused.
                    if (this.UseIce) //only check candidate pair states if ICE is *intended* to be used
                    {
                        //if the new active candidate pair is closed or failed, abort
                        if (value.State == CandidatePairState.Closed || value.State == CandidatePairState.Failed)
                        {
                            // Returning false leaves the current active pair untouched; callers
                            // that ignore the result keep the old pair, which may already be
                            // failed.
                            return false;
                        }
                        else
                        {
                            //if the new active candidate pair is a local relayed candidate pair in the form of closed, closing, or failed, abort
                            if (value.Local.Type == CandidateType.Relayed)
                            {
                                LocalRelayedCandidate localRelayed = (LocalRelayedCandidate)value.Local;
                                if (localRelayed.RelayState == LocalRelayedCandidateState.Closed || localRelayed.RelayState == LocalRelayedCandidateState.Closing || localRelayed.RelayState == LocalRelayedCandidateState.Failed)
                                {
                                    return false;
                                }
                            }
                        }
                    }

                    // The active pair is replaced only when the new value differs by Equals or
                    // none is set yet; re-assigning the same pair still runs the stop-pair removal
                    // above and StopNonActivePairs below, but raises no change event.
                    if ((_ActiveCandidatePair != null && !_ActiveCandidatePair.Equals(value)) || _ActiveCandidatePair == null)
                    {
                        _ActiveCandidatePair = value;
                        changed = true;
                        _log.Debug(string.Format("Setting new active candidate pair for ICE transport {1}: {0}", _ActiveCandidatePair.ToString(), Id));
                        // Only a Disconnected transport is lifted to Connected here; a transport
                        // still Checking moves to Connected through
                        // ProcessCandidatePairStateChange instead.
                        if (value.State == CandidatePairState.Succeeded && this.State == TransportState.Disconnected)
                        {
                            //an active candidate pair that is successful transition us from disconnected to connected (from flap due to bad connectivity)
                            this.State = TransportState.Connected;
                        }
                    }
                }

                if (changed)
                {
                    // The handler is copied to a local first so that an unsubscribe on another
                    // thread between the null check and the call cannot cause a null invocation.
                    Action2<Transport, CandidatePair> onActiveCandidatePairChange = OnActiveCandidatePairChange;
                    if (onActiveCandidatePairChange != null) onActiveCandidatePairChange(this, value);

                    //There is no state change caused by this assignment of ActiveCandidatePair,
                    //so the state change of the active candidate pair is processed explicitly here.
                    ProcessCandidatePairStateChange(_ActiveCandidatePair);
                }
                
                // This runs on every call, including a rejected or unchanged value, so keep-alive
                // stopping is re-evaluated against the current active pair each time.
                StopNonActivePairs();
            }
            return true;
        }

        internal void VerifyConnectivity()
        {
            // The pairs are copied under the lock and checked outside it, so VerifyConnectivity on
            // a pair can raise callbacks that take the lock without deadlocking against this
            // method holding it.
            List<CandidatePair> candidatePairs = new List<CandidatePair>();
            lock (_Lock)
            {
                candidatePairs.AddRange(_CandidatePairCache.Values);
            }
            foreach (CandidatePair candidatePair in candidatePairs)
            {
                candidatePair.VerifyConnectivity();
            }
        }

        public Candidate[] LocalCandidates { get { lock (_Lock) { return _LocalCandidates.ToArray(); } } }
#endregion

#region TransportImplementation

        ///<summary>
        ///Triggered when the selected pair changes.
        ///</summary>
        public event Action2<Transport, CandidatePair> OnActiveCandidatePairChange;

        /// <summary>
        /// Triggered when application data is received from a candidate.
        /// </summary>
        public override event Action1<DataBuffer> OnReceive;

#endregion

#region ActualImplementation

        /// <summary>
        /// Generic lock to share among all objects that manipulate data belonging to a given connection. This object is
        /// shared between RtpSocket, IceTransport, IceGatherer, StunTransaction, StunMessage, ConnectivityChecksList and ValidList.
        /// </summary>
        private object _Lock;

        private string _ConnectionId;

        private List<DataBuffer> _SendQueue = new List<DataBuffer>();

        private TransportState _State = TransportState.New;

        private ScheduledItem _TransitionToFailedStateSI;

        private Dictionary<string, CandidatePair> _CandidatePairCache = new Dictionary<string, CandidatePair>();

        private CheckList _CheckList;

        private ValidList _ValidList;

        private ScheduledItem _CandidatePairCheckSI;

        private Component _Component;

        private Gatherer _Gatherer;

        private IceParameters _RemoteParameters;

        private TransactionManager _TransactionManager;

        private CandidatePair _ActiveCandidatePair;

        private Scheduler _Scheduler;

        private long _TieBreaker;

        private long _LastStateChangeSystemTimestamp;

        private IcePolicy _IcePolicy = IcePolicy.Negotiated;

        private bool _UseIce = true;

        private Transport _RtcpTransport;

        private AtomicLong BytesSent = new AtomicLong();

        private AtomicLong BytesReceived = new AtomicLong();

        private Candidate _SingleRemoteCandidateForIceBypass;

        // create and configure the IceTransport
        // _TransactionManager is taken from the gatherer when the transport is started
        public Transport(object lockObject, string connectionId, Scheduler scheduler, TransportOptions options)
        {
            //Set an id for this IceTransport. This will be used for logging
            Id = Utility.GenerateId();

            //Schedule the connectivity checks task. Currently runs every 20 milliseconds.
            //It is run in a suspended mode, ie no connectivity checks are done until there are incoming remote candidates and the remote parameters are known.
            _CandidatePairCheckSI = new ScheduledItem(CheckCandidatePair, 0, 20);
            // With ICE the check task starts suspended and is woken when a pair enters Waiting;
            // UseIce is still at its default true here, and later changes to UseIce flip this flag
            // through its setter.
            _CandidatePairCheckSI.Suspended = UseIce;

            _Lock = lockObject;
            _ConnectionId = connectionId;
            _CheckList = new CheckList(_Lock);
            _ValidList = new ValidList(_Lock);
            _Scheduler = scheduler;

            _Component = Component.Rtp;
            _Gatherer = null;
            _RemoteParameters = null;
            // Goes through the Role setter, but _Role already starts as Controlling so no pairs
            // are touched; the check list is empty at this point anyway.
            this.Role = IceRole.Controlling; //default state
            _ActiveCandidatePair = null;

            Options = options;
        }

        /// <summary>
        /// Create an RTCP ICE transport sharing the same underlying candidates and role negotiation as this RTP ICE transport.
        /// </summary>
        public Transport CreateRtcpTransport()
        {
            lock (_Lock)
            {
                // Only one RTCP transport may exist, none is created once closed, and an RTCP
                // transport never creates its own RTCP transport; null reports each of these
                // cases.
                if (_RtcpTransport != null || State == TransportState.Closed || _Component == Component.Rtcp)
                {
                    return null;
                }
                // The RTCP transport shares the same lock, so both transports serialise against
                // each other; its policy is copied before UseIce so the policy setter cannot
                // override the explicit UseIce value.
                _RtcpTransport = new Transport(_Lock, _ConnectionId, _Scheduler, this.Options) { _Component = Component.Rtcp, IcePolicy = IcePolicy, UseIce = this.UseIce };
                // note, an important caveat: there is no gatherer or candidate pairs in this RTCP ICE transport.
                // Connectivity checks are a feature of an RTP ICE transport: RTCP datagrams are simply swapped
                // over top of whichever RTP candidate pair is connected.
                return _RtcpTransport;
            }
        }

        public void RemoveRtcpTransport()
        {
            lock (_Lock)
            {
                _RtcpTransport = null;
            }
        }

        public bool ClosingShouldNotTriggerGlobalNonGracefulShutdown { get; set; }
        
        //---------------------------------------------------------------------------
        // event handlers - connectivity checks for STUN over UDP
        //---------------------------------------------------------------------------
        private VALMEBEX.IceLink.Stun.BindingResponse VerifyIceRole(VALMEBEX.IceLink.Stun.Message message)
        {
            ControlledAttribute iceControlled = message.GetIceControlled();
            ControllingAttribute iceControlling = message.GetIceControlling();

            bool controlledAttributeExists = false; //if false, implies ICE-CONTROLLING attribute exists
            bool bothAttributesMissing = false; //if true, we need to issue a warning
            long attributeValue = -1;
            VALMEBEX.IceLink.Stun.BindingResponse response = null;
            // If both attributes are present, ICE-CONTROLLED is the one evaluated, since that
            // branch is tested first.
            if (iceControlled == null && iceControlling == null)
            {
                //it is not a problem if one of these two attributes is missing - only a problem if both are missing
                bothAttributesMissing = true;
                if (_log.IsWarnEnabled)
                    _log.Warn(String.Format("Incoming STUN request contains neither ICE-CONTROLLING not ICE-CONTROLLED attributes. There may exist an ICE-Role conflict, but it is not detectable."));
                //This is worth noting, because this type of connectivity check request is very unusual -
                //it means the remote client doesn't want to resolve ICE conflict resolution.
            }
            else if (iceControlled != null)
            {
                controlledAttributeExists = true;
                attributeValue = iceControlled.Value;
            }
            else
            {
                //only the ICE-CONTROLLING attribute exists here; see first if-statement of this function
                attributeValue = iceControlling.Value;
            }

            //This branch will conditionally trigger if the value of IceRole changes.
            //We must reevaluate this branch whenever a new IncomingStunRequest is received.
            //It may conditionally happen up to 2 times after a ReStart - see the UPDATE section of https://tools.ietf.org/html/rfc5245#section-7.2.1.2
            if (!bothAttributesMissing && Role == IceRole.Controlling && !controlledAttributeExists)
            {
                // Ties go to this side: an equal tie-breaker keeps the controlling role and
                // answers with a conflict error.
                if (_TieBreaker >= attributeValue)
                {
                    //Eg. If we are the client, and the remote peer is the server, and both are using IceRole.Controlling,
                    //the client sending this message must have a tie breaker >= to the server to remain the controlling entity.
                    if (_log.IsWarnEnabled)
                        _log.Warn(String.Format("Incoming STUN request contains ICE-CONTROLLING attribute, but local IceTransport also assumes the controlling role. Won the tie-breaker. Will send an error message back and retain the controlling role."));
                    response = CreateIceRoleConflictResponse(message.TransactionId);
                }
                else
                {
                    //Eg. If we are the client, and the remote peer is the server, and both are using IceRole.Controlling,
                    //the client sending this message must have a tie breaker < to the server to become the Controlled entity
                    //
                    //Switch to the controlled role - in this state we do not send a STUN error
                    if (_log.IsWarnEnabled)
                        _log.Warn(String.Format("Incoming STUN request contains ICE-CONTROLLING attribute, but local IceTransport also assumes the controlling role. Lost the tie-breaker. Will switch to the controlled role."));
                    // Switching roles through the setter reprioritises all existing pairs; the
                    // request is then answered with a normal success response.
                    this.Role = IceRole.Controlled;
                }
            }
            else if (!bothAttributesMissing && Role == IceRole.Controlled && controlledAttributeExists)
            {
                // An equal tie-breaker here also favours this side, which takes the controlling
                // role without sending an error.
                if (_TieBreaker >= attributeValue)
                {
                    if (_log.IsWarnEnabled)
                        _log.Warn(String.Format("Incoming STUN request contains ICE-CONTROLLED attribute, but local IceTransport also assumes the controlled role. Won the tie-breaker. Will switch to the controlling role."));
                    this.Role = IceRole.Controlling;
                }
                else
                {    
                    if (_log.IsWarnEnabled)
                        _log.Warn(String.Format("Incoming STUN request contains ICE-CONTROLLED attribute, but local IceTransport also assumes the controllED role. Lost the tie-breaker. Will send an error message back and retain the controlled role."));
                    response = CreateIceRoleConflictResponse(message.TransactionId);
                }
            }

            return response;
        }
        private VALMEBEX.IceLink.Stun.BindingResponse CreateIceRoleConflictResponse(DataBuffer transactionId)
        {
            VALMEBEX.IceLink.Stun.BindingResponse conflictResponse = new VALMEBEX.IceLink.Stun.BindingResponse(transactionId, false);
            // The described role is this side's role after resolution, which is also the role the
            // remote side shares.
            string desc = String.Format("Ice Role Conflict. Both peers assume the {0} role, but this entity won the tie-breaker.", Role == IceRole.Controlled ? "controlled" : "controlling");
            conflictResponse.SetErrorCode(new ErrorCodeAttribute(487, desc));

            // See https://tools.ietf.org/html/rfc5245#section-5.1.2
            // Regardless of IceRole, the remote peer expects the same type of attribute as in the incoming binding request

            if (this.Role == IceRole.Controlled)
            {
                conflictResponse.SetIceControlled(new ControlledAttribute(_TieBreaker));
            }
            else
            {
                conflictResponse.SetIceControlling(new ControllingAttribute(_TieBreaker));
            }
            return conflictResponse;
        }
        /// <summary>
        /// Answers an incoming connectivity check. The request is dropped silently when the
        /// transport is closed, not started, lacks remote parameters, or fails username or
        /// MESSAGE-INTEGRITY checks, so an unauthenticated sender gets no response at all.
        /// </summary>
        private void ProcessStunRequest(VALMEBEX.IceLink.Stun.Message message, Candidate localCandidate, TransportAddress remoteAddress)
        {
            //Yield resources if we are closed
            if (IsClosed) return;

            //DO NOT INITIALIZE ANY MODIFIED STATE. This method is occasionally invoked from the receive thread.

            IceParameters localParameters = null;
            if (_Gatherer != null)
            {
                localParameters = _Gatherer.LocalParameters;
            }
            else
            {
                return;
            }

            IceParameters remoteParameters = RemoteParameters;
            if (remoteParameters == null)
            {
                return;
            }

            VALMEBEX.IceLink.Stun.UsernameAttribute username = message.GetUsername();
            //Ignore request if it does not have a USERNAME attribute
            if (username == null)
            {
                if (_log.IsDebugEnabled) _log.Debug(string.Format("Ignoring request from {0}. Username required.", remoteAddress.ToString()));
                return;
            }

            // The expected USERNAME is local fragment, a colon, then remote fragment; for example
            // local "ab" and remote "cd" require "ab:cd", and the reversed order is rejected.
            string expectedUsername = string.Format("{0}:{1}", localParameters.UsernameFragment, remoteParameters.UsernameFragment);
            //Ignore request if it does not have expected format (short_term_remote_credential:short_term_local_credential)
            if (username.Value != expectedUsername)
            {
                if (_log.IsDebugEnabled) _log.Debug(string.Format("Ignoring request from {0}. Username '{1}' does not match expected value '{2}'.", remoteAddress.ToString(), username.Value, expectedUsername));
                return;
            }

            VALMEBEX.IceLink.Stun.MessageIntegrityAttribute messageIntegrity = message.GetMessageIntegrity();
            // Ignore request if it is not authenticated via MESSAGE-INTEGRITY. 
            // This is important to authenticate ICE messages and ensure that they are not spoofed. 

            if (messageIntegrity == null || !messageIntegrity.IsValid(VALMEBEX.IceLink.Stun.Utility.CreateShortTermKey(localParameters.Password)))
            {
                if (_log.IsDebugEnabled) _log.Debug(string.Format("Ignoring request from {0}. Message integrity check failed.", remoteAddress.ToString()));
                return;
            }

            //See https://tools.ietf.org/html/rfc5389#section-7.3.1.1
            VALMEBEX.IceLink.Stun.TransactionTransmitCounterAttribute retryCounter = message.GetTransactionTransmitCounter();
            
            // Role resolution can change Role before the response is built, so
            // CreateIceRoleConflictResponse and later pair creation see the updated role.
            VALMEBEX.IceLink.Stun.BindingResponse response = VerifyIceRole(message);
            
            //If the ice roles conflict, we will have an BindingResponse to a check request with an error code.
            //Otherwise, we will have null.
            bool issueIceRoleErrorResponse = false;
            if (response == null)
            {
                //At this point we have established that there is no ICE role conflict, so a successful
                //binding response is returned.
                response = new VALMEBEX.IceLink.Stun.BindingResponse(message.TransactionId, true);
            }
            else
            {
                issueIceRoleErrorResponse = true;
            }


            // The response is always sent, error or success, and carries the source address the
            // request came from so the remote side can learn its reflexive address.
            response.SetXorMappedAddress(new VALMEBEX.IceLink.Stun.XorMappedAddressAttribute(remoteAddress.IPAddress, remoteAddress.Port, message.TransactionId));
            response.SetMessageIntegrity(new VALMEBEX.IceLink.Stun.MessageIntegrityAttribute(VALMEBEX.IceLink.Stun.Utility.CreateShortTermKey(localParameters.Password)));
            response.SetFingerprint(new VALMEBEX.IceLink.Stun.FingerprintAttribute());

            // If we received a retry counter, we include it in our response per https://tools.ietf.org/html/rfc5389#section-7.3.1.1
            if (retryCounter != null)
            {
                response.SetTransactionTransmitCounter(retryCounter);
            }

            TransportAddress turnServer = null;
            if (localCandidate.Type == CandidateType.Relayed)
            {
                turnServer = ((LocalRelayedCandidate)localCandidate).TurnServer;
            }
            SendMessageArgs requestState = new SendMessageArgs(response, remoteAddress) { TurnRelay = turnServer };
            localCandidate.SendStunMessage(requestState);

            // After a role conflict error the request is not used to learn candidates or form
            // pairs; the remote side is expected to retry with the corrected role.
            if (issueIceRoleErrorResponse)
            {
                //When we have issued an ICE role conflict, we do not handle the remote candidate.
                return;
            }

            /*
            Upon receipt of a Binding request, do the following:
            - Create a new transport address for the source IP address and port. This is the
              source transport address of the request.
            - Create a new transport address for the destination IP address and port. This is
              the destination port of the request.
            - Create a Binding response as defined below, and add an XOR-MAPPED-ADDRESS
              attribute containing the source transport address. Send this response to
              the source transport address, sending it from the destination transport address.
            - Check the remote candidate inventory for a candidate whose transport address is
              equal to the source transport.If none of the candidates match, create a peer
              reflexive candidate using the source transport address and a type of "peer 
              reflexive.  Use the foundation specified.  Set its base to the local candidate
              that is associated with the local transport address on which this request appeared.

            ICE specification, (v21) section -  7.2.1.3 Learning Remote Candidates
            */

            // See if we have already learned about this remote address
            Candidate remoteCandidate = FindMatchingRemoteCandidate(remoteAddress.IPAddress, remoteAddress.Port);

            // Nope, the remote entity is not behind a NAT - create a new PeerReflexiveCandidate
            if (remoteCandidate == null)
            {
                // A private source address arriving through a relayed candidate is treated as
                // undeliverable, so no peer-reflexive candidate is learned from it.
                if (TransportAddress.IsPrivate(remoteAddress.IPAddress) && localCandidate.Type == CandidateType.Relayed)
                {
                    // Drop request just as though it was not delivered
                    if (_log.IsWarnEnabled) _log.Warn(String.Format("Check request discarded from {0} to {1}. Potential peer-reflexive candidate had a private IP address. (Is the TURN server on the same network as the local client?)", remoteAddress.ToString(), localCandidate.ToString()));
                    return;
                }

                // Assign a foundation for this candidate - we do this rather than let the Candidate constructor
                // choose a foundation for us because peers connected to the same gatherer are likely to receive
                // the same response, symmetric NAT notwithstanding.
                string foundation = "";
                bool foundationUnique = false;

                lock (_Lock)
                {
                    // A fresh id is drawn until no known remote candidate shares it, so a learned
                    // peer-reflexive candidate never collides with an existing foundation.
                    while (!foundationUnique)
                    {
                        foundationUnique = true;
                        foundation = Utility.GenerateId();

                        foreach (VALMEBEX.IceLink.Ice.Candidate candidate in _RemoteCandidates)
                        {
                            if (candidate.Foundation == foundation)
                            {
                                foundationUnique = false;
                            }
                        }
                    }

                    // The value of PRIORITY is set equal to the value of the PRIORITY attribute
                    // in the Binding request.
                    //
                    // From the ice specification (v21), section -  7.2.1.3 Learning Remote Candidates
                    long candidatePriority = message.GetPriority().Priority;

                    remoteCandidate = new VALMEBEX.IceLink.Ice.LocalReflexiveCandidate(_Lock,
                        foundation,
                        ProtocolType.Udp,
                        remoteAddress.IPAddress,
                        remoteAddress.Port,
                        CandidateType.PeerReflexive,
                        localCandidate.IPAddress,
                        localCandidate.Port)
                    {
                        LocalHostBaseCandidate = localCandidate,
                        Priority = candidatePriority,    
                        Username = remoteParameters.UsernameFragment,
                        Password = remoteParameters.Password 
                    };

                    if (_log.IsDebugEnabled) _log.Debug(string.Format("Learned new remote peer reflexive candidate {0}.", remoteCandidate.ToString()));

                    _RemoteCandidates.Add(remoteCandidate);
                }
            }

            CandidatePair candidatePair;

            // Pair lookup, creation and check-list insertion happen under one lock so that a
            // concurrent response or priority change cannot see a half-added pair.
            lock (_Lock) // Thread-safety by this.CheckCompleted() and this.ProcessCandidatePairPriorityChange
            {
                //see whether this check matches a candidate pair we already have
                candidatePair = _CheckList.FindMatchingCandidatePair(localCandidate, remoteCandidate);

                bool candidatePairCreated = true;
                bool candidatePairNominated = false;

                if (candidatePair == null)
                {
                    //"If the source transport address does not match any existing remote
                    //circuit, a new candidate pair is created, but it is not yet added to
                    //the check list.
                    //http://tools.ietf.org/html/draft-ietf-mmusic-ice-19#section-7.2.1.4

                    candidatePair = new VALMEBEX.IceLink.Ice.CandidatePair(_Lock,
                        localCandidate,
                        remoteCandidate,
                        localParameters,
                        remoteParameters,
                        Role,
                        _TieBreaker,
                        Component,
						_TransactionManager)
                    {
                        KeepAliveInterval = Options.KeepAliveInterval,
                        OnStunResponse = ProcessStunResponse,
                        OnStateChange = ProcessCandidatePairStateChange,
                        OnPriorityChange = ProcessCandidatePairPriorityChange
                    };

                    // Despite the name, false here marks a pair that did not exist before this
                    // request, which the triggered check list handles differently from a known
                    // pair.
                    candidatePairCreated = false; //we still need to assign a state and add it to the valid list

                    //This first only makes it known that some kind of incoming data was received, 
                    //so that ICE knows to stop testing the pair (as it has now found a path that works).
                    //This is used specifically in the case of peer-reflexive candidates.
                    candidatePair.NotifyDataReceived(null);

                    AddCandidatePairToCache(candidatePair);
                }
                else if (candidatePair.State == CandidatePairState.Succeeded && candidatePair.Nominated)
                {
                    //if we get a connectivity check from a candidate pair that is nominated, and our state is succeeded,
                    //we must be the controlled agent. Once we complete our connectivity check in response to the agent's
                    //(controlling agent's) check, we must ignore any further checks, because they will likely have a different
                    //remote transport Id (eg port), we'll move to an In-Progress state, and suddenly stop trying to consent to
                    //the candidate pair. In this case, ignore the check, as we've already completed it (as the controlled entity).

                    candidatePairNominated = true;
                }
                else
                {
                    //candidate pair exists
                    AddCandidatePairToCache(candidatePair);
                }

                if (candidatePairNominated == false)
                {
                    //insert the candidate into the learned or triggered check lists
                    _CheckList.AddToTriggeredCheckList(candidatePair, candidatePairCreated);

                    // Only the controlled side acts on USE-CANDIDATE; the controlling side ignores
                    // it in requests.
                    if (Role == IceRole.Controlled && message.GetUseCandidate() != null)
                    {
                        if (candidatePair.State == CandidatePairState.Succeeded)
                        {
                            // Handle #1. From http://tools.ietf.org/html/draft-ietf-mmusic-ice-19

                            // If the state of that pair is Succeeded, it means that the check
                            //   previously sent by this pair produced a successful result and the
                            //   pair was placed into the valid list.  Consequently, the agent now
                            //   sets the nominated flag in the valid list for this pair to true,
                            //   and sets the state to Succeeded.  If other pairs in the valid list
                            //   for the media stream have the same Foundation, Component ID, local
                            //   candidate, and remote candidate, the nominated flag MUST also be
                            //   set to true and their state set to Succeeded.

                            CandidatePair validListCandidatePair = null;

                            // A succeeded pair must point at its valid-list pair; if that pair is
                            // missing from the cache the nomination is abandoned and the request
                            // goes no further.
                            if (_CandidatePairCache.TryGetValue(candidatePair.RelatedValidPairId, out validListCandidatePair) == false)
                            {
                                Log.Error(String.Format("Received STUN response during connectivity checks in Controlled state with USE-Candidate flag set. Candidate Pair state with id {0} is Succeeded, but related valid pair with Id {1} has not been found in cache.", candidatePair.Id, candidatePair.RelatedValidPairId));
                                return;
                            }
	                        candidatePair.Nominated = true;
	                        validListCandidatePair.Nominated = true;
	                        ProcessNominatedPair();
	                    }
	                    else
                        {
                            //The action to be taken in this case is left undefined by RFC 5245: remember that
                            //USE-CANDIDATE was received and nominate the pair once its own check succeeds.
                            candidatePair.UseCandidateReceived = true;
                        }
                    }
                }
                else
                {
                    // For an already nominated pair the request only counts as proof of life,
                    // keeping the pair's consent fresh.
                    candidatePair.ReceivedSomething();
                }
            }
        }
        private void ProcessStunResponse(SendRequestSuccessArgs e)
        {
            // The whole response is processed under the shared lock, which DoProcessStunResponse
            // assumes for all the collections passed to it.
            lock (_Lock)
            {
                DoProcessStunResponse(
                    e,
                    _Gatherer,
                    RemoteParameters,
                    State,
                    true,
                    _CandidatePairCache,
                    _CheckList,
                    _ValidList,
                    _TieBreaker,
                    Component,
                    Options.KeepAliveInterval,
                    FindMatchingLocalCandidate,
                    ProcessStunResponse,
                    ProcessCandidatePairStateChange,
                    ProcessCandidatePairPriorityChange,
                    AddCandidatePairToCache,
                    ProcessNominatedPair,
                    UpdateRole,
                    Role,
                    _TransactionManager,
                    Id,
                    _Lock);
            }
        }
        private Candidate FindMatchingLocalCandidate(string ip, int port)
        {
            Gatherer gatherer = _Gatherer;
            if (gatherer != null)
            {
                return gatherer.FindMatchingLocalCandidate(ip, port);
            }
            return null;
        }
        private void UpdateRole(IceRole role)
        {
            Role = role;
        }
        /// <summary>
        /// Processes a response to a connectivity check sent on a pair. Returns true only when the
        /// response authenticated, carried a mapped address and produced a succeeded valid pair;
        /// every other outcome returns false, and some also fail the pair. Being static with every
        /// dependency passed in, it can be driven without a live transport.
        /// </summary>
        internal static bool DoProcessStunResponse(
            SendRequestSuccessArgs e,
            Gatherer gatherer,
            IceParameters remoteParameters,
            TransportState state,
            bool checkMessageIntegrity,
            Dictionary<string, CandidatePair> candidatePairCache,
            CheckList checkList,
            ValidList validList,
            long tieBreaker,
            Component component,
            int keepAliveInterval,
            Function2<string, int, Candidate> findMatchingLocalCandidate,
            Action1<SendRequestSuccessArgs> processStunResponse,
            Action1<CandidatePair> processCandidatePairStateChange,
            Action1<CandidatePair> processCandidatePairPriorityChange,
            Action1<CandidatePair> addCandidatePairToCache,
            Action0 processNominatedPair,
            Action1<IceRole> updateRole,
            IceRole role,
            TransactionManager transactionManager,
            string transportId,
            object locker // we assume that all of the rest of the arguments a thread-safe, which they are within an IceTransport context
            )
        {
            if (e == null) throw new Exception("ICE: Received STUN response but missing SendRequestSuccessArgs.");
            // Responses arriving after close or failure are ignored rather than raised as errors,
            // since checks may still be in flight when the transport stops.
            if (state == TransportState.Closed || state == TransportState.Failed)
            {
                return false;
            }
            if (gatherer == null) throw new Exception("ICE: Received STUN response but Gatherer is not assigned to the IceTransport.");
            if (remoteParameters == null) throw new Exception("ICE: Received STUN response but RemoteParameters is not assigned to the IceTransport.");
            if (candidatePairCache == null) throw new Exception("ICE: Received STUN response but CandidatePairCache was not created in IceTransport.");
            if (checkList == null) throw new Exception("ICE: Received STUN response but CheckList was not created in IceTransport.");
            if (validList == null) throw new Exception("ICE: Received STUN response but ValidList was not created in IceTransport.");
            if (transactionManager == null) throw new Exception("ICE: Received STUN response but Ice TransactionManager was not created in IceTransport.");
            if (transportId == null) throw new Exception("ICE: Received STUN response but Ice TransactionId was not set for IceTransport.");
            if (locker == null) throw new Exception("ICE: Received STUN response but lock object was not created in IceTransport.");
            SendMessageArgs req = (SendMessageArgs)e.Item.State;
            string candidatePairId = req.CandidatePairId;

            CandidatePair candidatePair = null;
            if (candidatePairCache.TryGetValue(candidatePairId, out candidatePair))
            {
                // The response must come from the exact address and port the check was sent to; a
                // mismatch fails the pair instead of being learned as a new path.
                if (e.RemoteAddress.IPAddress != candidatePair.Remote.IPAddress || e.RemoteAddress.Port != candidatePair.Remote.Port)
                {
                    candidatePair.Fail(new Error(
                        ErrorCode.IceConnectivityCheckFailed,
                        String.Format("Encountered error while processing STUN Binding Response. Remote address {0} did not match expected value {1}.",
                        e.RemoteAddress.ToString(),
                        candidatePair.Remote.ToString())));
                    return false;
                }

                VALMEBEX.IceLink.Stun.MessageIntegrityAttribute messageIntegrity;
                if (checkMessageIntegrity)
                {
                    //Authenticate the response by verifying the message integrity value against the remote
                    //password.
                    messageIntegrity = e.Response.GetMessageIntegrity();
                    if (messageIntegrity == null)
                    {
                        candidatePair.Fail(new Error(ErrorCode.IceConnectivityCheckFailed, String.Format("Check discarded from {0} to {1}. Message integrity not found.", candidatePair.Local.ToString(), candidatePair.Remote.ToString())));
                        return false;
                    }

                    // Responses are signed with the remote password, the counterpart of requests
                    // being verified with the local one.
                    bool isValid = messageIntegrity.IsValid(VALMEBEX.IceLink.Stun.Utility.CreateShortTermKey(candidatePair.Remote.Password));
                    if (isValid != true)
                    {
                        candidatePair.Fail(new Error(ErrorCode.IceConnectivityCheckFailed, String.Format("Check discarded from {0} to {1}. Message integrity check failed.", candidatePair.Local.ToString(), candidatePair.Remote.ToString())));
                        return false;
                    }
                }

                //Error response to connectivity check. Authentication is valid, transaction ended.
                Error error = DatagramSocketManager.ValidateResponse(req, e.Response, e.RemoteAddress);
                if (error != null)
                {
                    ErrorCode code = error.Code;

                    switch (code)
                    {
                        case ErrorCode.StunUnauthorized:
                        case ErrorCode.StunStaleCredentials:
                        case ErrorCode.StunInvalidMessageIntegrity:
                        case ErrorCode.StunMissingUsername:
                        // These errors may clear on retry, so the transaction is left in place and
                        // the pair is neither removed nor failed.
                        case ErrorCode.StunServerError:
                            {
                                //See https://tools.ietf.org/html/rfc5245#section-7.1.2.2 Failure Cases
                                //"If the check was sent via UDP, the client SHOULD retry, provided that the client has not already sent too 
                                //many requests for this transaction and the error is one that would suggest a retry would be beneficial
                                //to getting a success response."

                                //Error 401 means Unauthorized and suggests a password or username problem has occurred
                                //Error 438 means Stale Credentials and suggests a password or username problem has occurred

                                _log.Debug(String.Format("Retrying check from {0} to {1}. {2}", candidatePair.Local.TransportAddress.ToString(), candidatePair.Remote.TransportAddress.ToString(), error.GetDescription()));
                            }
                            return false;

                        case ErrorCode.StunIceRoleConflict: 
                            {
                                //http://tools.ietf.org/html/rfc5245#section-5.1.2.1
                                //If the agent is in the controlling role, and the ICE-CONTROLLING attribute is present in
                                //the request, then the agent MUST switch to the controlled role.
                            
                                //If the agent is in the controlled role, and the ICE-CONTROLLED attribute is present in
                                //the request, then the agent MUST switch to the controlling role.
                            
                                //After switching the role, the agent checks the message integrity
                                //of the request, and then generates a new request based on the
                                //updated role. The new request will contain either ICE-CONTROLLING 
                                //or ICE-CONTROLLED, as appropriate for the new role.
                                
                                IceRole newRole = (req.Message.GetIceControlled() == null ? IceRole.Controlled : IceRole.Controlling);
                                _log.Debug(String.Format("The remote peer reports ICE Role Conflict. Changing local ICE Role to {3}. Will retry check from {0} to {1}. {2}",
                                    candidatePair.Local.TransportAddress.ToString(),
                                    candidatePair.Remote.TransportAddress.ToString(),
                                    error.GetDescription(),
                                    newRole == IceRole.Controlled ? "controlled" : "controlling"));
                                if (updateRole != null) updateRole(newRole);

                                // By rule: after switching roles, we need to then generate a new request to replace the check we received.
                                // The new check is carried through from the triggered check list, so the candidate pair
                                // adjusts its role and sends the new check on the next CandidatePairCheckSI run.
                                checkList.AddToTriggeredCheckList(candidatePair, true);
                                //Do not fail - this would lead to a disconnected connection. 
                                return false;
                            }

                        default:
                            {
                                // Any other error ends the transaction and fails the pair for
                                // good.
                                transactionManager.Remove(e.Item, candidatePair);
                                candidatePair.Fail(new Error(ErrorCode.IceConnectivityCheckFailed, String.Format("Check failed from {0} to {1}: {2}", candidatePair.Local.TransportAddress.ToString(), candidatePair.Remote.TransportAddress.ToString(), error.GetDescription())));
                                return false;
                            }
                    }
                }

                //Valid response to connectivity check. Authentication is valid, transaction ended.
                transactionManager.Remove(e.Item, candidatePair);

                //Delivery was valid, it was a response to the original transaction, it authenticated. Finally check our server-reflexive address and create a candidate
                VALMEBEX.IceLink.Stun.XorMappedAddressAttribute mappedAddress = e.Response.GetXorMappedAddress();
                if (mappedAddress == null)
                {
                    candidatePair.Fail(new Error(ErrorCode.IceConnectivityCheckFailed, String.Format("Check discarded from {0} to {1}. XOR-mapped address not found.", candidatePair.Local.ToString(), candidatePair.Remote.ToString())));
                    return false;
                }

                //Try to find a matching CandidatePair
                //Locate the Candidate corresponding to this XOR-TransportAddress.
                Candidate localCandidate = null;
                if (findMatchingLocalCandidate != null)
                {
                    localCandidate = findMatchingLocalCandidate(mappedAddress.IPAddress, mappedAddress.Port);
                }

                if (localCandidate == null)
                {
                    // A private mapped address seen through a relay is rejected like an
                    // undelivered response, since it cannot be a reachable reflexive address for
                    // the remote side.
                    if (TransportAddress.IsPrivate(mappedAddress.IPAddress) && e.Relayed)
                    {
                        // Drop response just as though it was not delivered
                        candidatePair.Fail(new Error(ErrorCode.IceConnectivityCheckFailed, String.Format("Check discarded from {0} to {1}. Potential local peer-reflexive candidate had a private XOR-mapped IP address {2} and port {3}. (Is the TURN server on the same network as the remote client?)", candidatePair.Local.ToString(), candidatePair.Remote.ToString(), mappedAddress.IPAddress, mappedAddress.Port.ToString())));
                        return false;
                    }
                    Candidate baseCandidate = candidatePair.Local;
                    // A peer-reflexive candidate is never used as the base of another; its host
                    // base is used instead so the base chain stays one level deep.
                    if (baseCandidate.Type == CandidateType.PeerReflexive)
                    {
                        // base == local, watch for recursion
                        baseCandidate = ((LocalReflexiveCandidate)baseCandidate).LocalHostBaseCandidate;
                    }

                    // The value of PRIORITY is set equal to the value of the PRIORITY attribute
                    // in the Binding request.
                    //
                    // From the ice specification (v21), section -  7.1.2.1 Failure Cases
                    long candidatePriority = req.Message.GetPriority().Priority;

                    var pendingFoundation = Candidate.GenerateLocalCandidateFoundation(
                        CandidateType.PeerReflexive,
                        mappedAddress.IPAddress,
                        null,
						ProtocolType.Udp);
                    
                    var pendingCandidate = new LocalReflexiveCandidate(locker,
                        pendingFoundation,
                        ProtocolType.Udp,
                        mappedAddress.IPAddress,
                        mappedAddress.Port,
                        CandidateType.PeerReflexive,
                        baseCandidate.IPAddress,
                        baseCandidate.Port)
                    {
                        AdapterSpeed = baseCandidate.AdapterSpeed,
                        LocalHostBaseCandidate = baseCandidate,
                        Priority = candidatePriority,
                        Username = baseCandidate.Username,
                        Password = baseCandidate.Password,
                    };

					// The gatherer may return an already registered equivalent candidate instead
					// of the new one, which is why the log line fires only when the returned
					// object is the new candidate.
					localCandidate = gatherer.RegisterLocalPeerReflexiveCandidate(pendingCandidate);
					if (_log.IsDebugEnabled && localCandidate == pendingCandidate)
					{
	                    _log.Debug(String.Format("Learned new local peer reflexive candidate {0} for IceTransport {1}.", pendingCandidate.ToString(), transportId));
					}
                }
                else
                {
                    //Resolve any server reflexive candidates to their local host base before creating the candidate pair.
                    if (localCandidate.Type == CandidateType.ServerReflexive)
                    {
                        localCandidate = ((LocalReflexiveCandidate)localCandidate).LocalHostBaseCandidate;
                        if (localCandidate == null)
                        {
                            localCandidate = candidatePair.Local;
                        }
                    }
                }

                Candidate remoteCandidate = candidatePair.Remote;

                if (localCandidate == null || remoteCandidate == null)
                {
                    _log.Error(String.Format("Invalid candidates for candidate pair check. {0}{1}",
                        localCandidate == null ? "Local candidate was null. " : "",
                        remoteCandidate == null ? "Remote candidate was null." : ""));
                    return false;
                }

                // The valid pair may differ from the checked pair when the mapped address revealed
                // a different local candidate; it is looked up in the check list before a new one
                // is made.
                CandidatePair validListCandidatePair = checkList.FindMatchingCandidatePair(localCandidate, remoteCandidate);
                
                if (validListCandidatePair == null)
                {
                    validListCandidatePair = new CandidatePair(
                        locker,
                        localCandidate,
                        remoteCandidate,
                        gatherer.LocalParameters,
                        remoteParameters,
                        role,
                        tieBreaker,
                        component,
						transactionManager)
                    {
                        KeepAliveInterval = keepAliveInterval,
                        OnStunResponse = processStunResponse,
                        OnStateChange = processCandidatePairStateChange,
                        OnPriorityChange = processCandidatePairPriorityChange
                    };

                    if (addCandidatePairToCache != null) addCandidatePairToCache(validListCandidatePair);

                    validListCandidatePair.AssignPriority(role);

                    //http://tools.ietf.org/html/rfc5766#section-8
                    //TURN Allocations Set with Non-Multiplexed Candidates:
                    //The client will not start checks for the peer-reflexive candidate until its state becomes Valid,
                    //which requires that the transmission of the permission has succeeded.
                    if (validListCandidatePair.Local.Type == CandidateType.Relayed)
                    {
                        //Install permissions with the TURN server so that it forwards packets from the remote address.
                        validListCandidatePair.StartPermissionRequests();
                    }
                }

                validListCandidatePair.Valid = true;
                // A valid pair with no link points to itself, so nomination lookups through
                // RelatedValidPairId always find a valid pair.
                if (validListCandidatePair.RelatedValidPairId == null)
                {
                    validListCandidatePair.RelatedValidPairId = validListCandidatePair.Id;
                }
                validListCandidatePair.State = CandidatePairState.Succeeded;

                //insert the candidate into the valid list
                validList.AddCandidatePair(validListCandidatePair);

                //This candidate pair is the one that succeeded.
                candidatePair.RelatedValidPairId = validListCandidatePair.Id;
                candidatePair.State = CandidatePairState.Succeeded;

                //check the UseCandidate attribute for aggressive nomination.
                if ((role == IceRole.Controlling && req.Message.GetUseCandidate() != null) || ((role == IceRole.Controlled && candidatePair.UseCandidateReceived)))
                {
                    validListCandidatePair.Nominated = true;
                    if (processNominatedPair != null) processNominatedPair();
                }

                return true;
            }

            _log.Error(String.Format("Received STUN Response to a connectivity check on a candidate pair with ID {0}, but candidate pair with this ID does not exist in local cache. Discarding.", candidatePairId));

            return false;
        }

        private void ProcessLocalCandidate(Gatherer gatherer, Candidate localCandidate)
        {
            AddLocalCandidate(localCandidate);
        }

        private void AddLocalCandidate(Candidate localCandidate)
        {
            lock (_Lock)
            {
                // Server-reflexive candidates are replaced by their host base, because traffic is
                // sent from the base; this also keeps the reflexive and host forms from being
                // paired twice.
                if (localCandidate.Type == CandidateType.ServerReflexive)
                {
                    //convert local reflexive candidate to compatible local host candidate
                    //Use this for the candidate pair
                    localCandidate = ((LocalReflexiveCandidate)localCandidate).LocalHostBaseCandidate;
                }

                if (_LocalCandidates.Contains(localCandidate) == false)
                {
                    _LocalCandidates.Add(localCandidate);

                    // The candidate is still recorded after close, but no pairs are formed for it.
                    if (!IsClosed) //don't bother pairing up new candidates in a closed transport
                    {
                        foreach (Candidate remoteCandidate in _RemoteCandidates)
                        {
                            AddCandidatePair(localCandidate, remoteCandidate);
                        }
                    }
                }
            }
        }
        
        private void AddCandidatePair(Candidate localCandidate, Candidate remoteCandidate)
        {
            bool local_isPrivateIP = TransportAddress.IsPrivate(localCandidate.IPAddress);
            bool remote_isPrivateIP = TransportAddress.IsPrivate(remoteCandidate.IPAddress);

            //Ignore this pair if the local candidate is relayed with a public IP,
            //but the remote candidate IP is not public.
            if ((localCandidate.Type == CandidateType.Relayed && local_isPrivateIP == false) &&
                    (remote_isPrivateIP == true))
            {
                //Suppress this pair.  This turns the IceTransport from an RFC-5245-compliant implementation 
                //into a pseudo-ICE implementation that inhibits connectivity checks between normally acceptable candidate pairs.  
                return;
            }

            AddressType localCandidateAddressType = LocalNetwork.GetAddressType(localCandidate.IPAddress);
            AddressType remoteCandidateAddressType = LocalNetwork.GetAddressType(remoteCandidate.IPAddress);

            // Pairs are only formed between the same address family and the same protocol.
            if (localCandidateAddressType != remoteCandidateAddressType)
            {
                return;
            }

            if (localCandidate.Protocol != remoteCandidate.Protocol)
            {
                return;
            }

            // For IPv6 both sides must also be private or both public.
            if (localCandidateAddressType == AddressType.IPv6)
            {
                if (local_isPrivateIP != remote_isPrivateIP)
                {
                    return;
                }
            }

            // Remote candidates take their credentials from the remote parameters, which sign and
            // verify the checks on this pair.
            if (_RemoteParameters != null)
            {
                remoteCandidate.Username = _RemoteParameters.UsernameFragment;
                remoteCandidate.Password = _RemoteParameters.Password;
            }

            var candidatePair = new CandidatePair(_Lock,
                localCandidate,
                remoteCandidate,
                Gatherer.LocalParameters,
                this.RemoteParameters,
                this.Role,
                _TieBreaker,
                this.Component,
				_TransactionManager)
            {
                KeepAliveInterval = Options.KeepAliveInterval,
                OnStunResponse = ProcessStunResponse,
                OnStateChange = ProcessCandidatePairStateChange,
                OnPriorityChange = ProcessCandidatePairPriorityChange
            };

            bool added = false;
            // A relayed pair waits for TURN permissions before entering the check list; it is
            // cached only once ProcessGotOriginalRelayPermission admits it.
            if (candidatePair.AwaitingOriginalRelayPermissions)
            {
                candidatePair.OnOriginalRelayPermissionsObtained = ProcessGotOriginalRelayPermission;
                _CheckList.AddToAwaitingOriginalRelayPermissionsList(candidatePair);
            }
            else
            {
                added = _CheckList.AddToOrdinaryCheckList(candidatePair);
            }

            // A pair the check list refuses, such as a duplicate, is not cached, so responses for
            // it are never matched.
            if (added)
            {
                AddCandidatePairToCache(candidatePair);
            }
        }

        private void ProcessGotOriginalRelayPermission(CandidatePair pair)
        {
            lock (_Lock)
            {
                if (_CheckList.ProcessGotOriginalRelayPermission(pair))
                {
                    AddCandidatePairToCache(pair);
                }
            }
        }

        /// <summary>
        /// Run connectivity checks on candidate pairs.
        /// </summary>
        private void CheckCandidatePair(ScheduledItem item)
        {
            lock (_Lock)
            {
                CandidatePair candidatePair = _CheckList.GetWaitingCandidatePair();
                if (candidatePair == null)
                {
                    // No more candidate pairs to check, suspend this ICE transport
					_CandidatePairCheckSI.Suspended = true;
                    return;
                }
                candidatePair.CheckForConnectivity();
            }
        }

        /// <summary>
        /// Determines if this Transport can send data.
        /// </summary>
        public override bool IsClosed 
        {
            get 
            {
                return (State == TransportState.Closed);
            }
        }

        /// <summary>
        /// The state of this ICE transport.
        /// </summary>
        public TransportState State 
        {
            get 
            {
                return _State;
            }
            private set
            {
                lock (_Lock)
                {
                    if (_State != value)
                    {
                        bool cancelStateTransition = false;
                        Scheduler scheduler = _Scheduler;

                        // Closed is final; no transition leaves it, including to Failed.
                        if (_State == TransportState.Closed)
                        {
                            //Do not make state transitions from Closed to any other state
                            cancelStateTransition = true;
                        }
                        else if (value == TransportState.Connected)
                        {
                            // The dead-stream timer is cancelled only when an active pair exists,
                            // so a refused move to Connected keeps the pending failure.
                            if (scheduler != null && _ActiveCandidatePair != null)
                            {
                                //As this transition is no longer Disconnected, there is no longer a need to await its deadstream timeout.
                                scheduler.Remove(_TransitionToFailedStateSI);
                            }

                            // Connected always implies an active pair, which lets Send and the
                            // round-trip properties rely on one once connected.
                            if (_ActiveCandidatePair == null)
                            {
                                //We cannot enter a connected state without an active candidate pair.
                                cancelStateTransition = true;
                            }
                        }
                        else if (value == TransportState.Closed || value == TransportState.Failed)
                        {
                            //As this transition is either Closed or Failed, there is no longer a need to await its transition to Failed.
                            if (scheduler != null)
                            {
                                scheduler.Remove(_TransitionToFailedStateSI);
                            }
                        }

                        if (cancelStateTransition == false)
                        {
                            if (Log.IsDebugEnabled)
                            {
                                if (_State == TransportState.Checking && value == TransportState.Connected)
                                {
                                    // The elapsed time is measured from the last state change,
                                    // which is when Checking was entered.
                                    int milliseconds = (int)((ManagedStopwatch.GetTimestamp() - _LastStateChangeSystemTimestamp) / Constants.TicksPerMillisecond);
                                    Log.Debug(String.Format("ICE transport {0} took {1}ms to find a successful candidate pair for connection {2}.", Id, milliseconds.ToString(), _ConnectionId));
                                }
                                
                                if (_State == TransportState.Failed && this.Error != null)
                                {
                                    Log.Debug(String.Format("Setting ICE transport {0} state to {1} for connection {2}. ({3})", Id, value.ToString().ToLower(), _ConnectionId, this.Error.Code.ToString()), this.Error.Exception);
                                }
                                else
                                {
                                    Log.Debug(String.Format("Setting ICE transport {0} state to {1} for connection {2}.", Id, value.ToString().ToLower(), _ConnectionId));
                                }
                            }

                            _State = value;

                            _LastStateChangeSystemTimestamp = ManagedStopwatch.GetTimestamp();

                            // Queued data is flushed on entering Connected; State is reread here,
                            // though it equals value at this point.
                            if (State == TransportState.Connected)
                            {
                                if (_SendQueue.Count > 0)
                                {
                                    foreach (DataBuffer dataBuffer in _SendQueue)
                                    {
                                        Send(dataBuffer);
                                    }
                                    _SendQueue.Clear();
                                }
                            }

                            //raise on state change callback in the user if desired
                            RaiseStateChange();

                            if (value == TransportState.Disconnected && scheduler != null)
                            {
                                //Post a failure notification if we are disconnected beyond the dead stream timeout.
                                int timeout = Options == null ? 0 : (Options.DeadStreamTimeout < 0 ? 0 : Options.DeadStreamTimeout);

                                _TransitionToFailedStateSI = new ScheduledItem(TransitionToFailedStateOnDeadStreamTimeout, timeout, timeout, ScheduledItem.Unset, repeatCount: 1);

                                scheduler.Add(_TransitionToFailedStateSI);
                            }
                            if (value == TransportState.Failed)
                            {
                                if (this._CandidatePairCache.Count > 0)
                                {
                                    _log.Debug(string.Format("ICE transport {0}: State of connectivity checks on candidate pairs:", Id));
                                    foreach (CandidatePair pair in this._CandidatePairCache.Values)
                                    {
                                        _log.Debug(string.Format("ICE transport {0}: {1} - {2}", Id, pair.ToString(), pair.State.ToString()));
                                    }
                                }
                                else
                                {
                                    _log.Debug(string.Format("ICE transport {0}: Connectivity checks could not be conducted - there were no candidate pairs.", Id));
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Fires once after the dead-stream timeout; it removes its own item first, and fails the
        /// transport only if it is still Disconnected, so reconnecting in time avoids failure.
        /// </summary>
        private void TransitionToFailedStateOnDeadStreamTimeout(ScheduledItem item)
        {
            Scheduler scheduler = _Scheduler;
            if (scheduler != null)
            {
                scheduler.Remove(item);
            }

            lock (_Lock)
            {
                if (State == TransportState.Disconnected)
                {
                    //If we are still disconnected after the dead stream timeout expires, fail ourselves.
                    Error = new Error(ErrorCode.ConnectionDeadStream, new Exception("Dead stream detected."));
                    State = TransportState.Failed;
                }
            }
        }

        public Error Error { get; private set; }

        /// <summary>
        /// Start the ICE transport with a gatherer, remote parameters and role.
        /// </summary>
        public bool Start(Gatherer gatherer, IceParameters remoteParameters, IceRole role, long tieBreaker)
        {
            lock (_Lock)
            {
                // A transport may start fresh or restart after Closed; any active state returns
                // false. A closed gatherer is an error, while a component mismatch only returns
                // false.
                if (State != TransportState.New && State != TransportState.Closed)
                {
                    return false;
                }

                if (gatherer.State == IceGatheringState.Closed)
                {
                    throw new Exception("Cannot start ICE transport: supplied gatherer is in an invalid state.");
                }

                if (gatherer.Component != this.Component)
                {
                    _log.Error("Components do not match.");
                    return false;
                }

                // The check task is added before the candidates are paired, but it stays suspended
                // until a pair reaches Waiting.
                _Scheduler.Add(_CandidatePairCheckSI);
                _TransactionManager = gatherer.TransactionManager;
                State = TransportState.Checking;

                //Note that OnIncomingApplicationData refers to application data here, not STUN binding request or response,
                //but data that comes from a gatherer, and is handed up to this IceTransport.
                _Gatherer = gatherer;

                _RemoteParameters = remoteParameters;
                Role = role;
                _TieBreaker = tieBreaker;

                // Removing before adding keeps a restart from subscribing the same handler twice.
                _Gatherer.OnLocalCandidate -= ProcessLocalCandidate;
                _Gatherer.OnLocalCandidate += ProcessLocalCandidate;

                _Gatherer.OnIncomingApplicationData -= ProcessIncomingApplicationData;
                _Gatherer.OnIncomingApplicationData += ProcessIncomingApplicationData;

                _Gatherer.OnStunRequest = ProcessStunRequest;

                foreach (Candidate localCandidate in _Gatherer.LocalCandidates)
                {
                    AddLocalCandidate(localCandidate);
                }

                // In bypass mode the single remote candidate is paired with the gatherer's default
                // local candidate and made active without checks; a relayed default first waits
                // for TURN permissions.
                if (this.UseIce == false && ActiveCandidatePair == null && SingleRemoteCandidateForIceBypass != null)
                {
                    //attempt to find a candidate pair with which to loopback our traffic
                    Candidate defaultLocalCandidate = gatherer.DefaultLocalCandidate;
                    if (defaultLocalCandidate != null)
                    {
                        var candidatePair = new CandidatePair(_Lock,
                                                                defaultLocalCandidate,
                                                                _SingleRemoteCandidateForIceBypass,
                                                                this.Gatherer.LocalParameters,
                                                                this.RemoteParameters,
                                                                this.Role,
                                                                _TieBreaker,
                                                                this.Component,
                                                                this._TransactionManager)
                            {
                                KeepAliveInterval = Options.KeepAliveInterval,
                                OnStunResponse = ProcessStunResponse,
                                OnStateChange = ProcessCandidatePairStateChange
                            };

                        AddCandidatePairToCache(candidatePair);
                        candidatePair.BypassConnectivityChecks();

                        if (defaultLocalCandidate.Type == CandidateType.Relayed)
                        {
                            candidatePair.OnOriginalRelayPermissionsObtained = ProcessGotOriginalRelayPermissionsNonIceCP;
                            candidatePair.StartPermissionRequests();
                        }
                        else
                        {
                            DoSetActiveCandidatePair(candidatePair);
                        }
                    }
                }


                return true;
            }
        }

        private void ProcessGotOriginalRelayPermissionsNonIceCP(CandidatePair pair)
        {
            DoSetActiveCandidatePair(pair);
        }

        private void ProcessCandidatePairStateChange(CandidatePair pair)
        {
            // The state is read once without the lock to skip cheap cases, then reread under the
            // lock because it can change in between.
            if (State == TransportState.New || State == TransportState.Closed)
            {
                return;
            }

            lock (_Lock) //thread safety using ProcessIncomingStunRequest SetActiveCandidatePair
            {
                if (State == TransportState.New || State == TransportState.Closed || pair == null)
                {
                    return;
                }

                CandidatePairState pairState = pair.State;

                if (pairState == CandidatePairState.Succeeded)
                {
                    // Without ICE the active pair is set explicitly, so succeeding pairs do not
                    // reselect it.
                    if (UseIce)
                    {                        
                        UpdateActivePair();
                    }

                    if ((State == TransportState.Checking || State == TransportState.Disconnected) && ActiveCandidatePair != null)
                    {
                        State = TransportState.Connected;
                    }
                }

                else if (pairState == CandidatePairState.InProgress)
                {
                    if (_CheckList.AtLeastOneCandidatePairSucceeded == false)
                    {
                        State = TransportState.Checking;
                    }
                    else
                    {
                        // If this ICE transport is already connected, do not set its state to checking
                        // if a candidate pair has changed state and its state is In-Progress, because
                        // we call it connected to ICE if at least one candidate pair succeeds.
                        State = TransportState.Connected;
                    }
                }
                else if (pairState == CandidatePairState.Failed)
                {
                    // Only failure of the active pair triggers reselection; the transport becomes
                    // Disconnected only when every check finished and none succeeded.
                    if (ReferenceEquals(ActiveCandidatePair, pair))
                    {
                        UpdateActivePair();
                    }

                    if (_CheckList.ConnectivityChecksCompletedAndNoneSucceeded)
                    {
                        State = TransportState.Disconnected;
                    }
                }
                else if (pairState == CandidatePairState.ConnectivityLost)
                {
                    CandidatePair active = ActiveCandidatePair;

                    if (active == null || (pair.Equals(active)))
                    {
                        //this connection is lost and currently active; update what connection is currently active
                        //so we can failover to another, less optimal succeeded connection if possible 
                        UpdateActivePair();
                    }
                }
                else if (pairState == CandidatePairState.Closed)
                {
                    // A closed pair always triggers reselection; Failed is entered when nothing is
                    // left to succeed.
                    UpdateActivePair();

                    //if no more checks left - transition to failed
                    if (_CheckList.ConnectivityChecksCompletedAndNoneSucceeded)
                    {
                        State = TransportState.Failed;
                    }
                }
                else if (pairState == CandidatePairState.Waiting && UseIce)
                {
                    //begin candidate pair checks 
                    _CandidatePairCheckSI.Suspended = false;

                    if (_CheckList.AtLeastOneCandidatePairSucceeded)
                    {
                        State = TransportState.Connected;
                    }
                    else
                    {
                        State = TransportState.Checking;
                    }
                }
            }
        }
        
        /// <summary>
        /// Stop the ICE transport, causing it to remain NOT CONNECTED
        /// </summary>
        public bool Stop()
        {
			lock (_Lock)
            {
                // Stop is refused only when already Closed; a Failed transport stays Failed rather
                // than becoming Closed.
                if (State != TransportState.New && State != TransportState.Checking &&
                    State != TransportState.Failed && State != TransportState.Connected &&
                    State != TransportState.Disconnected)
                {
                    return false;
                }

                RemoveRtcpTransport();

                // Pending transactions for this transport are removed so responses cannot reach it
                // after it is cleared.
                if (_TransactionManager != null)
                {
                    _TransactionManager.Remove(this);
                }

                _Scheduler.Remove(_CandidatePairCheckSI);
                _Scheduler.Remove(_TransitionToFailedStateSI);

                RemoveRtcpTransport();
                _SendQueue.Clear();
                _LocalCandidates.Clear();
                _RemoteCandidates.Clear();
                _ValidList.Clear();
                List<CandidatePair> stoppedPairs = new List<CandidatePair>(_CandidatePairCache.Values);
                _CandidatePairCache.Clear();
                _ActiveCandidatePair = null;

                //The underlying candidates are not closed here, as they may be shared with other connections.
                if (State != TransportState.Failed)
                {
                    State = TransportState.Closed;
                }
                // Pairs are stopped only after Closed, so their closing does not move the
                // transport to Failed.
                _CheckList.Clear();
                foreach (CandidatePair pair in stoppedPairs)
                {
                    pair.Stop();
                }

                Gatherer gatherer = _Gatherer;
                if (gatherer != null)
                {
                    gatherer.OnIncomingApplicationData -= ProcessIncomingApplicationData;
                    gatherer.OnLocalCandidate -= ProcessLocalCandidate;
                    _Gatherer = null;
                }
                _RemoteParameters = null;
                return true;
            }
        }

        // Handle data on the wire prepared by the application layer (unwrapped RTP or RTCP data).
        private void ProcessIncomingApplicationData(DataBuffer data, Candidate localCandidate, TransportAddress remoteAddress)
        {
            bool application = false;

            lock (_Lock)
            {
                // Application data is accepted only while Connected or Disconnected; during
                // Checking it is dropped and not counted.
                if (State == TransportState.Connected || State == TransportState.Disconnected)
                {
                    application = true;

                    CandidatePair candidatePair = null;

                    Candidate remoteCandidate = FindMatchingRemoteCandidate(remoteAddress.IPAddress, remoteAddress.Port);

                    if (remoteCandidate != null)
                    {
                        candidatePair = _ValidList.FindMatchingCandidatePair(localCandidate, remoteCandidate);

                        // Data is not dropped when it comes from a candidate pair that is only in the check list.
                        if (candidatePair == null)
                        {
                            candidatePair = _CheckList.FindMatchingCandidatePair(localCandidate, remoteCandidate);
                        }

                        if (candidatePair != null)
                        {
                            candidatePair.NotifyDataReceived(data);
                        }
                    } 
                    else if (this.UseIce == false)
                    {
                        //We are forcing ICE to bypass connectivity checks and loopback our traffic straight from sender to receiver.
                        //In this case we just assume that we can move data on the active candidate pair.
                        CandidatePair activePair = ActiveCandidatePair;
                        if (activePair != null)
                        {
                            activePair.NotifyDataReceived(data);
                        }
                    }

                    BytesReceived.Add(data.Length);
                }
            }

            // OnReceive is raised outside the lock so handlers can call back into the transport
            // without holding it.
            if (application)
            {
                Action1<DataBuffer> onReceive = OnReceive;
                if (onReceive != null) onReceive(data);
            }
        }

        private void RaiseStateChange()
        {
            Action1<Transport> onStateChange = OnStateChange;
            if (onStateChange != null) onStateChange(this);
        }

        ///<summary>
        ///Send data.
        ///</summary>
        public override void Send(DataBuffer buffer)
        {
            // With no active pair the buffer is dropped, not counted and not queued; send errors
            // are stored in Error instead of thrown.
            CandidatePair candidatePair = ActiveCandidatePair;
            if (candidatePair != null)
            {
                try
                {
                    BytesSent.Add(buffer.Length);
                    candidatePair.Send(buffer);
                }
                catch (Exception ex)
                {
                    Error = new Error(ErrorCode.IceSendError, ex);
                }
            }
        }

        //---------------------------------------------------------------------------
        // public events
        //---------------------------------------------------------------------------
        public event Action1<Transport> OnStateChange;

#region IceLink5_StunServiceProperties

        internal IcePolicy IcePolicy
        {
            get
            {
                return _IcePolicy;
            }
            set
            {
                if (_IcePolicy != value)
                {
                    _IcePolicy = value;
                    // Disabled and Required force UseIce; Negotiated leaves it unchanged.
                    if (_IcePolicy == IcePolicy.Disabled)
                    {
                        this.UseIce = false;
                    }
                    else if (_IcePolicy == IcePolicy.Required)
                    {
                        this.UseIce = true;
                    }
                }
            }
        }

        //store ICE or non-ICE operating mode locally so that we can avoid bouncing into locks and breaking performance
        //over repeatedly asking a gatherer, who has already observed multiple candidates for multiple peers
        internal bool UseIce 
        {
            get
            {
                return _UseIce;
            }
            set
            {
                if (_UseIce != value)
                {
                    //STUN connectivity checks run only when ICE is used
                    _CandidatePairCheckSI.Suspended = !value;

                    _UseIce = value;
                }
            }
        }

        public Candidate SingleRemoteCandidateForIceBypass
        {
            get
            {
                return _SingleRemoteCandidateForIceBypass;
            }
            set
            {
                lock (_Lock)
                {
                    if (!IsClosed)
                    {
                        // Setting the same address and port again is ignored, so no second bypass
                        // pair is created.
                        if (value != null && _SingleRemoteCandidateForIceBypass != null && value.IPAddress == _SingleRemoteCandidateForIceBypass.IPAddress && value.Port == _SingleRemoteCandidateForIceBypass.Port)
                        {
                            return;
                        }
                        _SingleRemoteCandidateForIceBypass = value;
                        if (this.UseIce == false && _SingleRemoteCandidateForIceBypass != null && _Gatherer != null)
                        {
                            //attempt to find a candidate pair with which to loopback our traffic
                            Candidate defaultLocalCandidate = _Gatherer.DefaultLocalCandidate;
                            if (defaultLocalCandidate != null)
                            {
                                var candidatePair = new CandidatePair(_Lock,
                                    defaultLocalCandidate,
                                    _SingleRemoteCandidateForIceBypass,
                                    this.Gatherer.LocalParameters,
                                    this.RemoteParameters,
                                    this.Role,
                                    _TieBreaker,
                                    this.Component,
                                    this._TransactionManager)
                                {
                                    KeepAliveInterval = Options.KeepAliveInterval,
                                    OnStunResponse = ProcessStunResponse,
                                    OnStateChange = ProcessCandidatePairStateChange
                                };

                                AddCandidatePairToCache(candidatePair);
                                candidatePair.BypassConnectivityChecks();

                                if (defaultLocalCandidate.Type == CandidateType.Relayed)
                                {
                                    candidatePair.OnOriginalRelayPermissionsObtained = ProcessGotOriginalRelayPermissionsNonIceCP;
                                    candidatePair.StartPermissionRequests();
                                }
                                else
                                {
                                    DoSetActiveCandidatePair(candidatePair);
                                }
                            }
                        }
                    }
                }
            }
        }

#endregion

        public void AddRemoteCandidate(Candidate remoteCandidate)
        {
            lock (_Lock)
            {
                // Without ICE, a signalled remote candidate replaces the single bypass target
                // rather than joining a list.
                if (this.UseIce == false)
                {
                    this.SingleRemoteCandidateForIceBypass = remoteCandidate;
                    return;
                }

                if (IsClosed)
                {
                    return;
                }

                /*
                http://tools.ietf.org/html/rfc5245#section-7.1.1
                When a peer-reflexive candidate (that is, not server-reflexive) is
                later signaled in an offer or answer, before forming the check
                lists, the agent will compute its priority, which may cause changes
                in the relative order relationship with other candidates, if that
                candidate has a higher priority.
                */

                Candidate existingCandidate = null;

                foreach (Candidate candidate in _RemoteCandidates)
                {
                    if (candidate.Equals(remoteCandidate))
                    {
                        //Match has been found-existing candidate must be updated:
                        //see https://tools.ietf.org/html/rfc5245#section-7.1.1
                        existingCandidate = candidate;
                    }
                }
                // Only a previously learned peer-reflexive candidate is updated from signalling; a
                // duplicate of any other type is ignored.
                if (existingCandidate != null && existingCandidate.Type == CandidateType.PeerReflexive)
                {
                    //remote peer knew of ip address and signalled it again
                    if (existingCandidate.Priority != remoteCandidate.Priority)
                    {
                        Log.Debug(String.Format("Remote peer signalled a candidate {0} but this peer is already known via ICE peer reflection. Will update this candidate's properties and change its priority from {1} to {2}. This may change active candidate pair for ICE Transport {3}.",
                            remoteCandidate.ToString(),
                            existingCandidate.Priority.ToString(),
                            remoteCandidate.Priority.ToString(),
                            Id));
                    }
                    existingCandidate.UpdateProperties(remoteCandidate);
                }

                //Match has not been found-hook up candidate pairs linked to this remote candidate
                if (existingCandidate == null)
                {
                    this._RemoteCandidates.Add(remoteCandidate);

                    foreach (Candidate localCandidate in _LocalCandidates)
                    {
                        AddCandidatePair(localCandidate, remoteCandidate);
                    }
                }
            }
        }

#endregion

#region Testing Utilities
        public VALMEBEX.IceLink.Ice.Candidate FindMatchingRemoteCandidate(string ipAddress, int port)
        {
            lock (_Lock)
            {
                foreach (VALMEBEX.IceLink.Ice.Candidate candidate in _RemoteCandidates)
                {
                    if (candidate.IPAddress == ipAddress && candidate.Port == port)
                    {
                        return candidate;
                    }
                }
                return null;
            }
        }

        private void AddCandidatePairToCache(CandidatePair candidatePair)
        {
            lock (_Lock)
            {
                // Pairs are keyed by Id, and a later pair with the same Id replaces the earlier
                // one.
                _CandidatePairCache[candidatePair.Id] = candidatePair;
            }
        }

        private static ILog _log = Log.GetLogger(typeof(Transport));
#endregion

        private void ProcessCandidatePairPriorityChange(CandidatePair candidatePair)
        {
            lock (_Lock)
            {
                // Priority changes matter only for pairs in the valid list; other pairs will be
                // placed by their own success.
                CandidatePair validPair = _ValidList.FindMatchingCandidatePair(candidatePair.Local, candidatePair.Remote);
                if (validPair != null)
                {
                    Log.Debug(string.Format("The priority of the candidate pair {0} changed. This may lead to setting a new active candidate pair.", candidatePair.ToString()));
                    _ValidList.Reorder(validPair);
                    UpdateActivePair();
                }
                else
                {
                    Log.Debug(string.Format("The priority of the candidate pair {0} changed, but connectivity checks on this candidate pair have not yet completed. No priority reordering is necessary.", candidatePair.ToString()));
                }
            }
        }
        private void UpdateActivePair()
        {
            ProcessNominatedPair();
        }
        private void ProcessNominatedPair()
        {
            CandidatePair pair = _ValidList.NominatedPairWithHighestPriority;
            lock (_Lock) // Thread-safety for IceTransport.Close() and the connectivity check thread
            {
                // After close only clearing to null is allowed, so a closed transport never gains
                // an active pair; with no nominated pair this also clears the active pair.
                if (!IsClosed || pair == null)
                {
                    ActiveCandidatePair = pair;
                }
            }
        }
        private void StopNonActivePairs()
        {
            // With the ActiveOnly keep-alive policy, only the active pair keeps running.
            if (Options.KeepAlivePolicy == KeepAlivePolicy.ActiveOnly)
            {
                lock (_Lock)
                {
                    foreach (CandidatePair pair in _ValidList.CandidatePairs)
                    {
                        StopNonActivePair(pair);
                    }
                }
            }
        }
        private void StopNonActivePair(CandidatePair pair)
        {
            if (!pair.Equals(ActiveCandidatePair))
            {
                // Lower-priority pairs stop at once; a higher-priority succeeded pair is kept 5000
                // ms so it can be selected again, and that delayed stop is cancelled if it becomes
                // active.
                if (ActiveCandidatePair == null || ActiveCandidatePair.Priority > pair.Priority)
                {
                    pair.Stop();
                }
                else
                {
                    if (pair.StopCandidatePair == null &&
                        pair.State == CandidatePairState.Succeeded)
                    {
                        ScheduledItem item = new ScheduledItem(delegate(ScheduledItem unused) { pair.Stop(); }, 5000, repeatCount: 1);
                        pair.StopCandidatePair = item;
                        if (_Scheduler != null) _Scheduler.Add(item);
                    }
                }
            }
        }
        public void UpdateStats(TransportStats stats)
        {
            // Byte counters are read without the lock; the candidate and pair lists are
            // snapshotted under it and their stats gathered outside it.
            stats.BytesSent = BytesSent.Value;
            stats.BytesReceived = BytesReceived.Value;
            Candidate[] localCandidates;
            Candidate[] remoteCandidates;
            CandidatePair[] candidatePairs;
            CandidatePair activeCandidatePair;
            lock (_Lock)
            {
                localCandidates = this.LocalCandidates;
                remoteCandidates = this.RemoteCandidates;
                var list = new List<CandidatePair>();
                foreach (CandidatePair pair in _CandidatePairCache.Values)
                {
                    list.Add(pair);
                }
                candidatePairs = list.ToArray();
                activeCandidatePair = this.ActiveCandidatePair;
            }
            var localCandidateStats = new List<CandidateStats>();
            foreach (Candidate local in localCandidates)
            {
                localCandidateStats.Add(local.GetStats());
            }
            var remoteCandidateStats = new List<CandidateStats>();
            foreach (Candidate remote in remoteCandidates)
            {
                remoteCandidateStats.Add(remote.GetStats());
            }
            var candidatePairStats = new List<CandidatePairStats>();
            foreach (CandidatePair candidatePair in candidatePairs)
            {
                candidatePairStats.Add(candidatePair.GetStats(Id));
            }
            stats.LocalCandidates = localCandidateStats.ToArray();
            stats.RemoteCandidates = remoteCandidateStats.ToArray();
            stats.CandidatePairs = candidatePairStats.ToArray();
            if (activeCandidatePair != null)
            {
                stats.ActiveCandidatePair = activeCandidatePair.GetStats(Id);
            }
        }
    }
}
