/*
 * Runs ICE candidate gathering and traffic over one UDP socket. Start creates the host candidate
 * and any server-reflexive candidates built from configured public addresses, sets Complete, and
 * then starts the receive loop. GatherLocalNonHostCandidates records the server and builds a
 * fallback chain of its IP addresses, then sends a STUN Binding or TURN Allocate request. The
 * receive loop unwraps TURN Data indications and matches responses to transactions through
 * TransactionManager. DoProcessServerResponse then raises relayed or server-reflexive candidates,
 * or retries along the chain, or finalises gathering. The shared Lock guards State changes, and
 * _OrderedIPAddresses drives every retry to a next address.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using VALMEBEX.IceLink.Stun.Turn;
using System.Threading;
using VALMEBEX.IceLink.Stun;

namespace VALMEBEX.IceLink.Ice
{
    internal class DatagramSocketManager : SocketManager
    {
        /// <summary>
        /// Reads Socket into a local once, so both checks test the same instance; no socket counts
        /// as closed.
        /// </summary>
        private bool SocketIsClosed
        {
            get
            {
                var desocket = Socket;
                if (desocket == null) return true;
                if (desocket.IsClosed) return true;
                return false;
            }
        }

        /// <summary>
        /// Throws if already Gathering or Complete, so it is meant to run before any gathering. The
        /// host candidate is always stored in LocalHostCandidate, even when policy hides it,
        /// because reflexive candidates and the address-family check in
        /// GatherLocalNonHostCandidatesForAddress depend on it.
        /// </summary>
        public override bool Start(GatherOptions options)
        {
            GatherOptions = options;

            lock (Lock)
            {
                if (State == IceGatheringState.Gathering || State == IceGatheringState.Complete)
                {
                    string err = String.Format("Could not start Datagram Socket Manager {1}: it is in {0} state.", State.ToString(), Id);
                    _Log.Debug(err);
                    throw new Exception(err);
                }
                try
                {
                    var socket = Socket;
                    // Host foundation comes from candidate type, local IP and protocol only (no
                    // server), so host candidates sharing an IP and protocol share a foundation.
                    string foundation = Candidate.GenerateLocalCandidateFoundation(CandidateType.Host, Socket.LocalIPAddress, null, Protocol);
                    var lch = new Candidate(Lock, foundation, Protocol, Socket.LocalIPAddress, Socket.LocalPort, CandidateType.Host)
                    {
                        AdapterSpeed = socket.AdapterSpeed,
                        DispatchStunMessage = SendStunMessage,
                        DispatchApplicationData = SendApplicationData,
                        RelayProtocol = Protocol
                    };
                    LocalHostCandidate = lch;

                    // Under NoHost or Relay the host candidate exists only as a base and is never
                    // announced.
                    if (GatherOptions.Policy == IceGatherPolicy.All)
                        RaiseLocalCandidate (lch);

                    // Configured public addresses become server-reflexive candidates without any
                    // STUN exchange. Each one reuses the host port and takes the host address and
                    // port as its base.
                    if (options.PublicIPAddresses != null &&
                        GatherOptions.Policy != IceGatherPolicy.Relay) // srflx are pointless if we are only using relays
                    {
                        foreach (var pip in options.PublicIPAddresses)
                        {
                            string serverFoundation = Candidate.GenerateLocalCandidateFoundation(CandidateType.ServerReflexive, pip, null, Protocol);
                            var srch = new LocalReflexiveCandidate(Lock, serverFoundation, Protocol, pip, lch.Port, CandidateType.ServerReflexive, lch.IPAddress, lch.Port)
                            {
                                RelayProtocol = Protocol,
                                LocalHostBaseCandidate = lch
                            };

                            RaiseLocalCandidate(srch);
                        }
                    }
                    // Complete is set at once; a later GatherLocalNonHostCandidates call moves
                    // Complete back to Gathering.
                    State = IceGatheringState.Complete;
                }
                catch (Exception ex)
                {
                    string err = String.Format("Could not start Datagram Socket Manager {0}:{1}.", Id, ex.ToString());
                    _Log.Debug(err);
                    // Rethrown after logging, so the lock is released and DoListen is never
                    // reached on failure.
                    throw ex;
                }
            }
            
            // Called outside the lock. If the socket is already closed, DoListen marks the manager
            // Closed, yet Start still returns true.
            DoListen();
            return true;
        }

        /// <summary>
        /// Returns null when the response is acceptable, otherwise the first problem found, in
        /// order: a Binding request must get a Binding response, and transaction IDs must match
        /// byte for byte. An error response must also carry an ERROR-CODE that maps to a known
        /// error type. A success response to a non-Binding request passes with no type check.
        /// </summary>
        internal static Error ValidateResponse(SendMessageArgs sendRequestArgs, Stun.Message response, TransportAddress remoteAddress)
        {
            if (sendRequestArgs.Message is BindingRequest && ! (response is BindingResponse))
            {
                return new Error(ErrorCode.StunInvalidResponseType, new Exception("Client generated a STUN Binding Request but received a message of the type other than Binding Response."));
            }

            if (! sendRequestArgs.Message.TransactionId.SequenceEquals(response.TransactionId))
            {
                return new Error(ErrorCode.StunInvalidTransactionId, new Exception(string.Format("Response transaction ID {0} does not match request transaction ID {1}.", response.TransactionId.ToHexString(), sendRequestArgs.Message.TransactionId.ToHexString())));
            }

            if (response.MessageType == MessageType.ErrorResponse)
            {
                var eca = response.GetErrorCode();
                if (eca == null)
                {
                    return new Error(ErrorCode.StunInvalidErrorCode, new Exception("Error response received, but no error code was supplied."));
                }

                // The typed error returned here is what DoProcessServerResponse later casts by
                // code: UnauthorizedStunError, StaleNonceError or TryAlternateStunError.
                var sce = Stun.Error.CreateStunError(eca.Code, response);
                if (sce != null)
                {
                    return sce;
                }

                return new Error(ErrorCode.StunUnknownStunErrorCode, new Exception(string.Format("Server responded with an unknown error code ({0}).", eca.Code.ToString())));
            }

            return null;
        }

        /// <summary>
        /// Only Binding and Allocate response classes are processed; any other message matched to a
        /// transaction is ignored, and its transaction is left in place by this method.
        /// </summary>
        private void ProcessServerResponse(SendRequestSuccessArgs successArgs)
        {
            if (successArgs.Response is BindingResponse || successArgs.Response is AllocateResponse)
                DoProcessServerResponse(successArgs);
        }

        /// <summary>
        /// Returns true only when a valid response was accepted. Every path removes the transaction
        /// before returning, except the address-family path, where NextIpAllocateRequest removes
        /// it.
        /// </summary>
        private bool DoProcessServerResponse(SendRequestSuccessArgs successArgs)
        {
            var scheduledItem = successArgs.Item;
            var state = (SendMessageArgs) scheduledItem.State;

            Error error = ValidateResponse(state, successArgs.Response, successArgs.RemoteAddress);
            // TURN handling follows the response class, so an error reply to an Allocate must
            // parse as AllocateResponse to get the nonce, realm and mismatch handling below.
            bool isTurn = successArgs.Response is AllocateResponse;
            string serverType = "STUN";
            if (isTurn) serverType = "TURN";
            if (error == null)
            {
                string errMsg;

                // A reply from any address other than the one targeted is dropped with no
                // candidate and no retry.
                if (! successArgs.RemoteAddress.Equals(state.Address))
                {
                    errMsg = string.Format("{2} server response source {0} does not match targeted endpoint {1}.",
                                           successArgs.RemoteAddress.ToString(), state.Address.ToString(), serverType);
                    _Log.Debug(errMsg);
                    RemoveTransaction(scheduledItem);
                    return false;
                }
                
                // get the mapped address
                string serverReflexiveAddress = null;
                int serverReflexivePort = 0;

                // XOR-MAPPED-ADDRESS is preferred over MAPPED-ADDRESS; if both are absent, the
                // address stays null and the port stays 0.
                XorMappedAddressAttribute xorMappedAddressAttribute = successArgs.Response.GetXorMappedAddress();
                if (xorMappedAddressAttribute != null)
                {
                    serverReflexiveAddress = xorMappedAddressAttribute.IPAddress;
                    serverReflexivePort = xorMappedAddressAttribute.Port;
                }
                else
                {
                    MappedAddressAttribute mappedAddressAttribute = successArgs.Response.GetMappedAddress();
                    if (mappedAddressAttribute != null)
                    {
                        serverReflexiveAddress = mappedAddressAttribute.IPAddress;
                        serverReflexivePort = mappedAddressAttribute.Port;
                    }
                }


                // The relayed candidate keeps the username, password, nonce and realm of the
                // request that succeeded, plus the server address, so its scheduled refresh
                // transactions can authenticate to the same server. Any exception here is only
                // logged, and the reflexive step below still runs.
                if (isTurn)
                {
                    // process server relayed candidate
                    try
                    {
                        var req = (AllocateRequest)(state.Message);
                        string relayPassword = state.RelayPassword;
                        string username = req.GetUsername() == null ? string.Empty : req.GetUsername().Value;

                        XorRelayedAddressAttribute relayed = successArgs.Response.GetXorRelayedAddress();
                        LifetimeAttribute lifetimeAttribute = successArgs.Response.GetLifetime();

                        string realm = req.GetRealm() == null ? string.Empty : req.GetRealm().Value;
                        string nonce = req.GetNonce() == null ? string.Empty : req.GetNonce().Value;


                        // A wildcard relayed IP is replaced by the IP the response came from,
                        // keeping the relayed port.
                        if (TransportAddress.IsAny(relayed.IPAddress))
                        {
                            relayed.IPAddress = successArgs.RemoteAddress.IPAddress;
                        }
                        string relayedFoundation = Candidate.GenerateLocalCandidateFoundation(CandidateType.Relayed, relayed.IPAddress, successArgs.RemoteAddress, Protocol);
                        var relayedCandidate = new LocalRelayedCandidate(Lock, relayedFoundation, Protocol, relayed.IPAddress, relayed.Port, xorMappedAddressAttribute.IPAddress, xorMappedAddressAttribute.Port,
                            lifetimeAttribute.Lifetime, username, relayPassword, nonce, realm, state.Address, TransactionManager, GatherOptions.StunRequestTimeout)
                        {
                            AdapterSpeed = Socket.AdapterSpeed,
                            DispatchStunMessage = SendStunMessage,
                            DispatchApplicationData = SendApplicationData,
                            OnRelayStateChanged = ProcessRelayedCandidateStateChanged,
                            RelayProtocol = Protocol
                        };
                        // RTT is measured from this transaction's timing at the current scheduler
                        // time. A negative result means no usable sample, and both RTT fields keep
                        // their defaults. Otherwise the sample is folded into the candidate's
                        // current smoothed value.
                        long ct = Scheduler.GetCurrentTime();
                        int rtt = TransactionManager.CalculateInstantaneousRtt(true, successArgs, true, ct);
                        if (rtt >= 0)
                        {
                            relayedCandidate.LastRelayServerRoundTripTime = rtt;
                            relayedCandidate.SmoothedRelayServerRoundTripTime = TransactionManager.CalculateSmoothedRtt(rtt, relayedCandidate.SmoothedRelayServerRoundTripTime);
                        }
                        // Announced before refreshes start, so listeners see the candidate before
                        // any refresh traffic.
                        RaiseLocalCandidate(relayedCandidate);
                        relayedCandidate.StartScheduleRefreshTransactions();
                    }
                    catch (Exception ex)
                    {
                        var err = new Error(ErrorCode.IceLocalRelayedDatagramCandidateError, ex);
                        _Log.Debug(String.Format("Datagram Socket Manager: Could not process TURN server response: {0}", err.GetDescription()));
                    }
                }

                // Runs for both STUN and TURN successes when requested. The foundation uses the
                // host IP and the server address, so reflexive candidates learned through the same
                // server from the same host share a foundation. The base is the socket's own
                // address.
                if (state.RaiseServerReflexiveCandidates)
                {
                    // process server reflexive candidate
                    try
                    {
                        string serverFoundation = Candidate.GenerateLocalCandidateFoundation(CandidateType.ServerReflexive, LocalHostCandidate.IPAddress, successArgs.RemoteAddress, Protocol);
                        var serverCandidate = new LocalReflexiveCandidate(Lock, serverFoundation, Protocol, serverReflexiveAddress, serverReflexivePort, CandidateType.ServerReflexive, Socket.LocalIPAddress, Socket.LocalPort)
                        {
                            AdapterSpeed = Socket.AdapterSpeed,
                            DispatchStunMessage = SendStunMessage,
                            RelayProtocol = Protocol,
                            LocalHostBaseCandidate = LocalHostCandidate
                        };
                        RaiseLocalCandidate(serverCandidate);
                    }
                    catch (Exception ex)
                    {
                        var err = new Error(ErrorCode.IceLocalServerReflexiveCandidateError, ex);
                        _Log.Debug(String.Format("Datagram Socket Manager: Could not process STUN server response: {0}", err.GetDescription()));
                    }
                }
            }
            else
            {
                string errMsg;
                string nonceString = null;
                string realmString = null;

                // Requests already sent to this server IP; it is compared below with the binding
                // or allocate limit to decide whether to retry.
                int requestsSent = NumberOfStunRequests[state.Address.IPAddress];

                // A first 401 to a request that carried no nonce or realm is the normal challenge.
                // The server's nonce and realm are kept for the authenticated retry, which
                // proceeds without logging.
                if (isTurn && error.Code == ErrorCode.StunUnauthorized && state.Message.GetNonce() == null && state.Message.GetRealm() == null)
                {
                    // This is the first response from the server, with no credentials. It should return some.
                    UnauthorizedStunError unauth = (UnauthorizedStunError) error;
                    if (unauth.Nonce != null) nonceString = unauth.Nonce.Value;
                    if (unauth.Realm != null) realmString = unauth.Realm.Value;
                }
                else if (isTurn && error.Code == ErrorCode.StunStaleNonce)
                {
                    // A stale nonce keeps the new nonce and realm. The log text only predicts a
                    // retry; the real decision is made below.
                    StaleNonceError stale = (StaleNonceError)error;
                    if (stale.Nonce != null) nonceString = stale.Nonce.Value;
                    if (stale.Realm != null) realmString = stale.Realm.Value;

                    string willretry = "";

                    if (requestsSent < GatherOptions.TurnAllocateRequestLimit)
                        willretry = " Further attempts to establish server allocation will be made with an updated nonce.";

                    errMsg = string.Format("{3} server {0} reports error {1}.{2}", successArgs.RemoteAddress.ToString(), error.GetDescription(), willretry, serverType);
                    _Log.Debug(errMsg);
                }
                else if (error.Code == ErrorCode.StunTryAlternate)
                {
                    // Rewriting state.Address redirects the retry: endpointAddress and the port
                    // below are then read from the alternate server.
                    var tryAlt = (TryAlternateStunError)error;
                    // change server address for client request
                    state.Address = new TransportAddress(tryAlt.AlternateServer.IPAddress, tryAlt.AlternateServer.Port);
                    string willretry = "";
                    if (requestsSent < GatherOptions.TurnAllocateRequestLimit)
                    {
                        if (isTurn)
                            willretry = " Attempts to establish server allocation with a new server will be made.";
                        else
                            willretry = " Attempts to establish server binding with a new server will be made.";
                    }
                    errMsg = string.Format("{2} server sent an instruction to try an alternate server {0}.{1}.", state.Address.ToString(), willretry, serverType);
                    _Log.Debug(errMsg);
                }
                else if (error.Code == ErrorCode.StunAddressFamilyNotSupported)
                {
                    // we've sent an IPv4 request to an IPv6 server. 
                    var endpointtried = (SendMessageArgs) scheduledItem.State;
                    Log.Debug(string.Format("TURN server {0} reports error 440. Address family not supported.", endpointtried.Address.ToString()));
                    NextIpAllocateRequest(scheduledItem);
                    return false;
                }
                else // fatal error
                {
                    errMsg = "";

                    if (isTurn && error.Code == ErrorCode.StunTurnAllocationMismatch)
                    {
                        if (requestsSent < GatherOptions.TurnAllocateRequestLimit)
                        {
                            errMsg = string.Format("TURN allocate request to {0} from {1}: allocation mismatch detected. Further attempts to establish server allocation will be made.", successArgs.RemoteAddress.ToString(), Socket.LocalIPAddress);
                            _Log.Debug(errMsg);

                            var handler = OnAllocationMismatchException;
                            if (handler != null) handler(this);
                        }
                        else
                        {
                            errMsg = string.Format("TURN allocate request to {0} from {1}: allocation mismatch detected. No further attempts to establish server allocation will be made.", successArgs.RemoteAddress.ToString(), Socket.LocalIPAddress);
                            _Log.Debug(errMsg);
                        }
                    }
                    else
                    {
                        errMsg = string.Format("{2} server {0} reports error {1}.", successArgs.RemoteAddress.ToString(), error.GetDescription(), serverType);
                        _Log.Debug(errMsg);
                    }
                    FinaliseGathering(error);
                    RemoveTransaction(scheduledItem);
                    return false;
                }

                string endpointAddress = state.Address.IPAddress;

                // At most one of these can be true. Example: TurnAllocateRequestLimit 3 and
                // requestsSent 3 give turnSupported false. If the chain maps this IP to a next
                // one, the retry goes there with nonce and realm cleared, since they belonged to
                // the old server. With no mapping, TryGetValue leaves nextAddress null, and
                // gathering is finalised.
                bool stunSupported = !isTurn && requestsSent < GatherOptions.StunBindingRequestLimit;
                bool turnSupported = isTurn && requestsSent < GatherOptions.TurnAllocateRequestLimit;

                string nextAddress = endpointAddress;
                // Short-circuit: while still under the limit, TryGetValue is skipped and
                // nextAddress stays the current IP, so the retry targets the same server.
                if (!stunSupported && !turnSupported && _OrderedIPAddresses.TryGetValue(endpointAddress, out nextAddress))
                {
                    stunSupported = !isTurn;
                    turnSupported = isTurn;
                    nonceString = null;
                    realmString = null;
                }
                
                if (stunSupported || turnSupported)
                {
                    // if server supplied a realm and/or nonce, update the message before retrying
                    if (! String.IsNullOrEmpty(nonceString))
                    {
                        state.Message.SetNonce(new NonceAttribute(nonceString));
                    }

                    if (! String.IsNullOrEmpty(realmString))
                    {
                        state.Message.SetRealm(new RealmAttribute(realmString));
                    }


                    if (isTurn)
                    {
                        // The retry reuses the username of the original request and the stored
                        // relay password; the old transaction is removed only after the new one is
                        // scheduled.
                        ServerAllocate(state.Message.GetUsername().Value, state.RelayPassword, nextAddress, state.Address.Port, state.RaiseServerReflexiveCandidates, nonceString, realmString,
                                       SendServerAllocateStunMessage, ProcessServerResponse, SendAllocateRequestTimedout);
                    }
                    else
                    {
                        ServerBind(new TransportAddress(nextAddress, state.Address.Port), 
                            nonceString, SendServerBindStunMessage, ProcessServerResponse, SendBindingRequestTimedout);
                    }
                    RemoveTransaction(scheduledItem);
                    return false;
                }

                // No retry is possible, so gathering is finalised with the server's error.
                FinaliseGathering(error);
                RemoveTransaction(scheduledItem);
                return false;
            }

            // Only a validated response that matched its target reaches here.
            RemoveTransaction(scheduledItem);
            return true;
        }


        /// <summary>
        /// Acts only once no gathering requests remain pending. If any local candidate exists, a
        /// Gathering state becomes Complete. Only with no candidates at all is the error stored and
        /// the state set to Failed, so one failing server does not fail a manager that already has
        /// candidates.
        /// </summary>
        private void FinaliseGathering(Error err)
        {
            if (!IsGathering)
            {
                if (LocalCandidates != null && LocalCandidates.Count > 0)
                {
                    lock (Lock)
                    {
                        if (State == IceGatheringState.Gathering) State = IceGatheringState.Complete;
                    }
                }
                else
                {
                    this.Error = err;
                    State = IceGatheringState.Failed;
                }
            }
        }

        /// <summary>
        /// Parses the datagram as STUN. A TURN Data indication is unwrapped: its DATA payload and
        /// XOR-PEER-ADDRESS replace buffer and address, relayed becomes true, and the payload is
        /// parsed again, so application data returns a null message. For other input, or if a read
        /// throws, the original buffer and address come back with relayed false. In that case the
        /// message is whatever was parsed before the throw, possibly the outer Data indication or
        /// null.
        /// </summary>
        Stun.Message PostProcess(DataBuffer buffer, TransportAddress address, out DataBuffer newBuffer,
                                    out TransportAddress newAddress, out bool relayed)
        {
            Stun.Message msg = null;
            try
            {
                msg = VALMEBEX.IceLink.Stun.Message.ReadFrom(buffer);
                if (msg != null && msg is DataIndication)
                {
                    var turnMsg = (DataIndication) msg;

                    var dataAtt = turnMsg.GetData();
                    var addAtt = turnMsg.GetXorPeerAddress();

                    newBuffer = dataAtt.Data;
                    newAddress = new TransportAddress(addAtt.IPAddress, addAtt.Port);
                    relayed = true;

                    msg = VALMEBEX.IceLink.Stun.Message.ReadFrom(newBuffer);
                    return msg;
                }
            }
            catch
            {
            }

            newBuffer = buffer;
            newAddress = address;
            relayed = false;
            return msg;
        }

        /// <summary>
        /// Binding requests are sent unchanged on every transmission.
        /// </summary>
        private void SendServerBindStunMessage(ScheduledItem item)
        {
            SendMessageArgs sendRequestArgs = (SendMessageArgs)item.State;
            SendStunMessage(sendRequestArgs);
        }

        /// <summary>
        /// Each transmission of an Allocate stamps the scheduler's invocation count into the
        /// message, so retransmissions differ in this attribute while keeping the same transaction
        /// ID.
        /// </summary>
        private void SendServerAllocateStunMessage(ScheduledItem item)
        {
            // set the transaction transmit counter
            SendMessageArgs sendRequestArgs = (SendMessageArgs)item.State;

            Stun.Message message = sendRequestArgs.Message;

            int transmitCnt = item.InvocationCount;
            message.SetTransactionTransmitCounter(new TransactionTransmitCounterAttribute(transmitCnt));
            SendStunMessage(sendRequestArgs);
        }


        /// <summary>
        /// Shared dispatcher for server requests and, through candidates, connectivity checks. A
        /// failed dispatch is reported to OnFailure or logged. Unless the manager is Closed, it
        /// then marks the whole manager Failed with that error.
        /// </summary>
        private void SendStunMessage(SendMessageArgs context)
        {
            Error error = null;
            if (! TryDispatchStunMessage(context, out error))
            {
	            if (State != IceGatheringState.Closed)
	            {
	                Action1<SendRequestFailureArgs> onFailure = context.OnFailure;
	                var fail = new SendRequestFailureArgs {CandidatePairId = context.CandidatePairId, Error = error, Address = context.Address, TurnRelay = context.TurnRelay};
	                if (onFailure != null)
	                {
	                    onFailure(fail);
	                }
	                else
	                {
	                    _Log.Debug(String.Format("Unable to send request: {0}", error.GetDescription()));
	                }
	                this.Error = error;
	                State = IceGatheringState.Failed;
	            }
            }
        }

        /// <summary>
        /// On timeout, the same request is sent to the next IP in the fallback chain, with no
        /// nonce. This happens only after GatherLocalNonHostCandidates has recorded a Server. The
        /// timed-out transaction is always removed, and at the chain's end nothing further is sent.
        /// </summary>
        private void SendBindingRequestTimedout(ScheduledItem item)
        {
            SendMessageArgs args = (SendMessageArgs)item.State;
            TransportAddress localAddress = LocalTransportAddress;
            string sLocal = localAddress == null ? string.Empty : localAddress.ToString();
            _Log.Warn(string.Format("Binding request from {1} to {0} timed out.", args.Address.ToString(), sLocal));
            string endpoint = args.Address.IPAddress;
            if (Server != null)
            {
                string nextAddress = null;
                if (_OrderedIPAddresses.TryGetValue(endpoint, out nextAddress))
                {
                    ServerBind(new TransportAddress(nextAddress, args.Address.Port), null, SendServerBindStunMessage, ProcessServerResponse, SendBindingRequestTimedout);
                }
            }

            RemoveTransaction(item);
        }

        /// <summary>
        /// Allocate timeouts share the fallback logic used for error 440.
        /// </summary>
        private void SendAllocateRequestTimedout(ScheduledItem item)
        {
            SendMessageArgs args = (SendMessageArgs)item.State;
            TransportAddress localAddress = LocalTransportAddress;
            string sLocal = localAddress == null ? string.Empty : localAddress.ToString();
            _Log.Warn(string.Format("Allocate request from {1} to {0} timed out.", args.Address.ToString(), sLocal));

            NextIpAllocateRequest(item);
        }


        /// <summary>
        /// Starts a fresh Allocate to the next IP after the current one, on the same port and with
        /// the same username and password, but with no nonce or realm, since those are per server.
        /// The last address has no chain entry, so the sequence stops there. The current
        /// transaction is always removed.
        /// </summary>
        private void NextIpAllocateRequest(ScheduledItem item)
        {
            SendMessageArgs args = (SendMessageArgs)item.State;
            string endpoint = args.Address.IPAddress;
            if (Server != null)
            {
                string nextAddress = null;
                if (_OrderedIPAddresses.TryGetValue(endpoint, out nextAddress))
                {
                    ServerAllocate(args.Message.GetUsername().Value, args.RelayPassword, nextAddress, args.Address.Port, args.RaiseServerReflexiveCandidates, null, null, 
                                    SendServerAllocateStunMessage, ProcessServerResponse, SendAllocateRequestTimedout);
                }
            }

            RemoveTransaction(item);
        }


        /// <summary>
        /// Serialises the message into a pooled buffer sized by GetLength. TurnPreProcess may
        /// replace both the bytes and the destination when a relay is given. The pooled buffer is
        /// freed in finally on every path. A send error reported by the socket is replaced with a
        /// generic SocketSendError, and exceptions are logged and returned as SocketSendError.
        /// </summary>
        private bool TryDispatchStunMessage(SendMessageArgs e, out Error error)
        {
            try
            {
                if (SocketIsClosed)
                {
                    error = new Error(ErrorCode.SocketClosed, new Exception("Datagram socket is closed."));
                    return false;
                }

                DataBuffer temp = VALMEBEX.IceLink.DataBufferPool.Instance.Take(e.Message.GetLength());
                try
                {
                    e.Message.WriteTo(temp);

                    TransportAddress destination = e.Address;

                    DataBuffer preprocessed = null;
                    // The relay address decides what is actually sent: both the outgoing buffer
                    // and the destination are taken from TurnPreProcess's outputs.
                    TurnPreProcess(temp, destination, e.TurnRelay, out preprocessed, out destination);

                    DatagramSocket s = Socket;
                    if (!s.IsClosed)
                    {
                        error = s.Send(preprocessed, destination.IPAddress, destination.Port);
                        if (error != null)
                        {
                            error = new Error(ErrorCode.SocketSendError, new Exception("Unspecified socket send failure."));
                            return false;
                        }
                        
                    }

                    error = null;
                    return true;
                }
                finally
                {
                    temp.Free();
                }
            }
            catch (Exception ex)
            {
                error = new Error(ErrorCode.SocketSendError, ex);
                _Log.Error(string.Format("Could not send message: {0}", ex.Message));
                return false;
            }
        }

        /// <summary>
        /// Rejected in the Closed, Closing, Failed and New states, and for null arguments, without
        /// changing state. A closed socket or a send exception, by contrast, stores the error and
        /// sets the whole manager to Failed. On a normal send the socket's own Send result is
        /// returned as is.
        /// </summary>
        protected override Error SendApplicationData(DataBuffer buffer, Candidate remote, TransportAddress turnRelay)
        {
            // don't accept data sending attempts when closed
            // or closing
            if (State == IceGatheringState.Closed || State == IceGatheringState.Closing ||
                State == IceGatheringState.Failed || State == IceGatheringState.New)
            {
                return new Error(ErrorCode.SocketManagerInvalidState,
                               String.Format(
                                   "Attempt to send message while Datagram Socket Manager in {0} state.", State.ToString()));
            }

            if (remote == null)
            {
                return new Error(ErrorCode.SocketManagerInvalidState, "Attempted to send payload data to null candidate.");
            }

            if (buffer == null)
            {
                return new Error(ErrorCode.SocketManagerInvalidState, "Attempted to send null payload data.");
            }

            if (SocketIsClosed)
            {
                Error = new Error(ErrorCode.SocketClosed, new Exception("Could not send application data: socket is closed."));
                State = IceGatheringState.Failed;
                return Error;
            }

            try
            {
                TransportAddress addr = remote.TransportAddress;

                DataBuffer preprocessed = null;
                // When a TURN relay is given, the payload and address sent come from
                // TurnPreProcess rather than from the remote candidate directly.
                TurnPreProcess(buffer, addr, turnRelay, out preprocessed, out addr);

                var s = Socket;
                if (!s.IsClosed)
                {
                    return s.Send(preprocessed, addr.IPAddress, addr.Port);
                }

                Error = new Error(ErrorCode.SocketClosed, new Exception("Could not send application data: socket is not open."));
                State = IceGatheringState.Failed;
                return Error;
            }
            catch (Exception ex)
            {
                if (_Log.IsDebugEnabled)
                {
                    _Log.Debug("Could not send on socket.", ex);
                }
                Error = new Error(ErrorCode.SocketSendError, ex);
                State = IceGatheringState.Failed;
                return Error;
            }
        }



        /// <summary>
        /// Closes an open socket. The log lines about having nothing to close are skipped while the
        /// manager is terminating.
        /// </summary>
        protected override void CloseSocket()
        {
            var s = Socket;
            if (s != null && !s.IsClosed)
            {
                s.Close();
                _Log.Debug(String.Format("Closed socket for socket manager {0}.", Id));
            }
            else if (s == null && !IsTerminatingOrTerminated)
            {
                _Log.Debug(String.Format(
                   "Could not close socket for socket manager {0}: no socket instantiated - nothing to close.", Id));
            }
            else if (s.IsClosed && !IsTerminatingOrTerminated)
            {
                _Log.Debug(String.Format("Could not close socket for socket manager {0}: socket already closed.",
                                         Id));
            }
        }

        internal override string LocalIpAddress
        {
            get
            {
                if (Socket != null) return Socket.LocalIPAddress;
                return string.Empty;
            }
        }

        internal override int LocalPort
        {
            get
            {
                if (Socket != null) return Socket.LocalPort;
                return 0;
            }
        }

        /// <summary>
        /// Reads 0 until Start has created the host candidate.
        /// </summary>
        internal override long AdapterSpeed
        {
            get { if (LocalHostCandidate == null) return 0L;  return LocalHostCandidate.AdapterSpeed; }
        }

        /// <summary>
        /// Posts one asynchronous receive. The loop continues only because ListenReceiveSuccess
        /// calls DoListen again after each datagram. With no socket, or a closed one, the manager
        /// is deregistered from TransactionManager and set to Closed, unless it is already Closed
        /// or Failed.
        /// </summary>
        private void DoListen()
        {
            var socket = Socket;
            if (socket != null && !SocketIsClosed)
            {
                socket.ReceiveAsync(ListenReceiveSuccess, ListenReceiveFailure);
                
            }
            else
            {
                TransactionManager.Remove(this);
                lock (Lock)
                {
                    // just being paranoid, as we don't know what state the calling threads are in
                    if (State != IceGatheringState.Closed && State != IceGatheringState.Failed)
                    {
                        State = IceGatheringState.Closed;
                    }
                }
            }
        }

        /// <summary>
        /// associate the manager with a service socket descriptor.
        /// </summary>
        public DatagramSocket Socket { get; private set; }

        /// <summary>
        /// Null when there is no socket; a null local IP becomes an empty string so the address can
        /// still be built.
        /// </summary>
        public TransportAddress LocalTransportAddress
        {
            get
            {
                var s = Socket;
                TransportAddress addy = null;
                if (s != null)
                {
                    string localip = s.LocalIPAddress;
                    if (localip == null)
                        localip = string.Empty;

                    addy = new TransportAddress(localip, s.LocalPort);
                }

                return addy;
            }
        }
        

        /// <summary>
        /// Application data goes to OnIncomingData together with the local candidate it arrived on.
        /// For relayed data that candidate is found by relay server address. STUN messages are
        /// first offered to TransactionManager as responses, keyed by Base64 transaction ID.
        /// Unmatched Binding requests (incoming connectivity checks) go to OnStunRequest, and any
        /// other unmatched message is dropped.
        /// </summary>
        private void ListenReceiveSuccess(DataBuffer buffer, String remoteIPAddress, int remotePort)
        {
            bool relayed = false;
            TransportAddress remoteaddy = new TransportAddress(remoteIPAddress, remotePort);
            DataBuffer newBuffer;
            TransportAddress newAddy;
            Stun.Message msg = PostProcess(buffer, remoteaddy, out newBuffer, out newAddy, out relayed);

            if (msg == null)
            {
                Candidate localcandy = LocalHostCandidate;
                if (relayed)
                {
                    var addy = new TransportAddress(remoteIPAddress, remotePort);

                    LocalRelayedCandidate lrc = null;

                    // The lookup key is the outer sender (the relay server) as text, not the peer
                    // taken from the Data indication.
                    if (!LocalRelayedCandidates.TryGetValue(addy.ToString(), out lrc))
                    {
                        _Log.Error(String.Format("Could not find local server relayed candidate matching incoming binding request for remote IP {0} and relay server {1}:{2}.",
                            newAddy.IPAddress, remoteIPAddress, remotePort.ToString()));
                        // An unmatched relayed packet is dropped; the early return must relisten
                        // itself, or receiving would stop.
                        if (State != IceGatheringState.Closed && State != IceGatheringState.Failed)
                            DoListen();
                        return;
                    }

                    localcandy = lrc;
                }

                if (newBuffer != null)
                    OnIncomingData(newBuffer, localcandy, newAddy);
            }
            else
            {
                // Must use the same Base64 form that outgoing requests were registered under, or
                // responses will not match.
                string id = Base64.EncodeBuffer (msg.TransactionId);

                if (!TransactionManager.TryTriggerOnResponse (id, new SendRequestSuccessArgs () {
                    RemoteAddress = newAddy,
                    Response = msg,
                    Relayed = relayed
                }) && msg is BindingRequest) {

                    Candidate localcandy = LocalHostCandidate;
                    if (relayed) {
                        var addy = new TransportAddress (remoteIPAddress, remotePort);

                        LocalRelayedCandidate lrc = null;

                        if (!LocalRelayedCandidates.TryGetValue (addy.ToString (), out lrc)) {
                            _Log.Error (String.Format ("Could not find local server relayed candidate matching incoming binding request for remote IP {0} and relay server {1}:{2}.",
                                newAddy.IPAddress, remoteIPAddress, remotePort.ToString ()));
                            // An unmatched relayed packet is dropped, and the receive loop
                            // continues.
                            if (State != IceGatheringState.Closed && State != IceGatheringState.Failed)
                                DoListen();
                            return;
                        }

                        localcandy = lrc;
                    }

                    var handler = OnStunRequest;
                    if (handler != null)
                        handler (msg, localcandy, newAddy);
                }
            }
            // Every datagram path ends here or relistens before returning. Once the state is
            // Closed or Failed, the loop stops.
            if (State != IceGatheringState.Closed && State != IceGatheringState.Failed)
            {
                // Listen again
                DoListen();
            }
        }

        /// <summary>
        /// A receive error ends the loop: the manager is deregistered and the socket closed. The
        /// error is recorded as Failed unless a close was already under way, which makes the
        /// failure expected.
        /// </summary>
        private void ListenReceiveFailure(Exception ex)
        {
            lock(Lock)
            {
                TransactionManager.Remove(this);
                CloseSocket();

                if (State != IceGatheringState.Closed && State != IceGatheringState.Closing)
                {
                    Error = new Error(ErrorCode.SocketReceiveError, ex);
                    State = IceGatheringState.Failed;
                }
            }
        }

        /// <summary>
        /// Fallback chain: each server IP maps to the next one in the server's list, and the last
        /// has no entry. For IPs [A, B, C] this gives A→B and B→C. Entries persist across calls and
        /// are overwritten by key.
        /// </summary>
        Dictionary<string, string> _OrderedIPAddresses = new Dictionary<string, string>();

        /// <summary>
        /// Protocol is fixed to UDP, and a null socket is refused here, so the Socket property is
        /// non-null from construction on.
        /// </summary>
        public DatagramSocketManager(object lockObject, DatagramSocket socket, TransactionManager manager) : base(lockObject, manager)
        {
            Protocol = ProtocolType.Udp;

            if (socket == null) throw new Exception("Socket cannot be null.");
            
            Socket = socket;
        }

        /// <summary>
        /// Set by Start; until then non-host gathering does nothing, and AdapterSpeed reads 0.
        /// </summary>
        internal Candidate LocalHostCandidate { get; private set; }

        /// <summary>
        /// Skips servers whose address type differs from the host's, and does nothing before Start.
        /// TURN always allocates, with raiseStun deciding whether the allocate response also yields
        /// a reflexive candidate. A STUN server is bound only when raiseStun is true.
        /// </summary>
        private void GatherLocalNonHostCandidatesForAddress(string serverIp, IceServer server, bool raiseStun)
        {
            string localip = LocalHostCandidate == null ? null : LocalHostCandidate.IPAddress;

            if (localip == null || serverIp == null || LocalNetwork.GetAddressType(localip) != LocalNetwork.GetAddressType(serverIp))
                return;

            if (server.IsTurn && serverIp != null)
            {
                ServerAllocate(server.Username, server.Password, serverIp, server.Port, raiseStun, null, null, 
                    SendServerAllocateStunMessage, ProcessServerResponse, SendAllocateRequestTimedout);
            }
            else if (server.IsStun && raiseStun && serverIp != null)
            {
                ServerBind(new TransportAddress(serverIp, server.Port), null, 
                    SendServerBindStunMessage, ProcessServerResponse, SendBindingRequestTimedout);
            }
        }

        /// <summary>
        /// Returns early when the server has no IP list. Under the lock it records the server for
        /// retries, builds the fallback chain and enters Gathering. Only Server.IPAddress is
        /// contacted directly; the other IPs are reached only through the chain after errors or
        /// timeouts.
        /// </summary>
        public void GatherLocalNonHostCandidates(IceServer server, IceGatherPolicy policy)
        {
            if (server.IPAddresses == null || server.IPAddresses.Length == 0)
            {
                _Log.Debug("Datagram socket manager cannot gather non-local candidates: server IP addresses not supplied.");
                return; // if there's no IP, we can't proceed.
            }

            lock (Lock)
            {
                Server = server; // kept for retries

                // if we got more than one ip address back, add the fallback addresses in "host order" to a dictionary
                var ips = server.IPAddresses;
                for (int i = 0; i < ips.Length; i++)
                {
                    if (ips.Length > i + 1)
                    {
                        _OrderedIPAddresses[ips[i]] = ips[i + 1];
                    }
                }

                // A Complete manager, as left by Start, re-enters Gathering, so gathering can
                // follow Start and can be repeated for further servers.
                if (State == IceGatheringState.New || State == IceGatheringState.Complete)
                {
                    State = IceGatheringState.Gathering;
                }
                else if (State == IceGatheringState.Closed)
                {
                    _Log.Error("Datagram socket manager in closed state when attempting to gather local candidates");
                    return;
                }
            }

            // Reflexive candidates are sought only under All or NoHost. Under Relay, TURN
            // allocations still happen, but no server-reflexive candidate is raised.
            bool stun = policy == IceGatherPolicy.All || policy == IceGatherPolicy.NoHost;

            if (Server.IPAddress != null)
            {
                GatherLocalNonHostCandidatesForAddress(Server.IPAddress, server, stun);
            }
            
            // If no gathering request is pending by now, the Gathering state set above is reverted
            // to Complete.
            if (!IsGathering)
            {
                lock (Lock)
                {
                    if (State == IceGatheringState.Gathering)
                        State = IceGatheringState.Complete;
                }
            }
        }

        private static ILog _Log = Log.GetLogger(typeof(DatagramSocketManager));
    }
}
