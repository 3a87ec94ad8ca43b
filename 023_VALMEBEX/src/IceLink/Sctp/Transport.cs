/*
 * Runs one SCTP association on top of a DTLS-backed bundle transport. It performs the INIT / INIT
 * ACK / COOKIE ECHO / COOKIE ACK handshake, splits outgoing messages into DATA chunks and
 * reassembles incoming ones, and exchanges SACK, HEARTBEAT ACK, FORWARD TSN and ERROR chunks.
 * Outgoing work is queued (control chunks in _SendControlChunkQueue, data in _SendDataQueue) and
 * drained by ProcessOutgoingQueueLoop, a scheduler item that calls BuildSctpPacket once per packet
 * before Dispatch hands the bytes to the DTLS transport. Incoming datagrams arrive through the
 * DTLS OnReceive event, are validated and walked chunk by chunk, and may queue replies and trigger
 * the same scheduler item. All association state lives in the TransmissionControlBlock and is
 * guarded by a lock object that the caller supplies and that both data queues share; Start hooks
 * the receive handlers and sends INIT, while Stop or a failure clears the queues.
 */
using System;
using System.Collections.Generic;

namespace VALMEBEX.IceLink.Sctp
{
    internal class Transport
    {
        #region Fields

        /// <summary>
        /// Logger shared by all instances. Most messages are guarded by IsVerboseEnabled, so the
        /// string formatting and Scheduler.GetCurrentTime calls are skipped unless verbose logging
        /// is on.
        /// </summary>
        private static ILog _log = Log.GetLogger(typeof(Transport));

        /// <summary>
        /// Default port number.
        /// </summary>
        internal const int DefaultPort = 5000;

        #region State Management

        /// <summary>
        /// Transmission Control Block holding all association state: verification tags, TSN
        /// counters, streams, SACK timing, partial reliability flags and the TcbState that State
        /// and _InnerState read. It is created in the constructor and never reassigned. A valid
        /// COOKIE ECHO imports parameters into it instead of replacing it.
        /// </summary>
        private TransmissionControlBlock _TCB;

        /// <summary>
        /// Lock object supplied by the constructor's caller and also handed to both data queues, so
        /// queue internals and this class serialize on one monitor. C# monitors are reentrant. That
        /// is why code already holding it can lock again without deadlock, for example the receive
        /// path calling RaiseReceivedMessage, or the nested lock inside BuildSctpPacket.
        /// </summary>
        private object _StateLock;

        /// <summary>
        /// Scheduler that runs _OutgoingQueueScheduledItem, the INIT and COOKIE ECHO resend items
        /// and delayed FORWARD TSN items. Every producer asks for a send pass by calling Trigger on
        /// the outgoing item.
        /// </summary>
        private Scheduler _Scheduler;

        #endregion

        #region Transmission

        /// <summary>
        /// Transport that Dispatch uses for outgoing bytes. Stop and CloseOnFailure set it to null,
        /// after which Dispatch drops packets without sending. SwitchToAlternativeInternalTransport
        /// replaces it with the alternative.
        /// </summary>
        private BundleTransport _InnerTransport;

        /// <summary>
        /// Second bundle transport. Start also hooks its DTLS receive event, so packets are
        /// accepted from either path while only InnerTransport sends. It may be null.
        /// </summary>
        private BundleTransport _InnerTransportAlternative;

        /// <summary>
        /// The one recurring scheduled item that runs ProcessOutgoingQueueLoop. The loop removes it
        /// on entry and re-adds it with a computed delay only while a retransmission or SACK
        /// deadline is pending; otherwise it waits for a Trigger from a producer.
        /// </summary>
        private ScheduledItem _OutgoingQueueScheduledItem;

        /// <summary>
        /// Largest message the peer accepts. Transport.Unset (-1) turns off the size check in
        /// SendData.
        /// </summary>
        private long _MaxMessageSize = Transport.Unset;

        /// <summary>
        /// Outgoing DATA chunks keyed by TSN, kept until acknowledged. SACK application,
        /// transmission marking and the congestion window value Cwnd are read from it.
        /// </summary>
        private SendDataQueue _SendDataQueue;

        /// <summary>
        /// FIFO of control chunks (INIT, INIT ACK, COOKIE ECHO, COOKIE ACK, HEARTBEAT ACK, ERROR,
        /// FORWARD TSN). BuildSctpPacket takes at most one per packet and always places it ahead of
        /// any SACK or DATA.
        /// </summary>
        private SendControlChunkQueue _SendControlChunkQueue = new SendControlChunkQueue();

        /// <summary>
        /// ERROR chunk that reports INIT ACK parameters we did not recognise. It is held back so it
        /// can share the packet with the COOKIE ECHO when the two serialize to 1050 bytes or less.
        /// If it is still set when COOKIE ACK arrives, it is queued as its own control chunk.
        /// </summary>
        private ErrorChunk _ErrorToCombineWithCookieEcho = null;

        /// <summary>
        /// Cursor into _SendDataQueue for the current send pass. ProcessOutgoingQueueLoop resets it
        /// to the first unacknowledged chunk, and BuildSctpPacket advances it by TSN as it packs
        /// chunks. Successive packets built in one pass therefore continue where the previous
        /// packet stopped.
        /// </summary>
        private DataChunk _NextDataChunkToBeExaminedForSending;

        #endregion

        #region Control Chunk Transmission

        /// <summary>
        /// Computed at the start of each send pass and true once the retransmission deadline has
        /// passed. While it is true, BuildSctpPacket resends already transmitted, unacknowledged
        /// chunks and steps over acknowledged ones.
        /// </summary>
        private bool _DataRetransmission;

        /// <summary>
        /// Checked before each dispatched packet. When it is zero or more, the sender calls
        /// ManagedThread.Sleep(1) and resets it to zero; otherwise it is incremented.
        /// </summary>
        private int _NumberOfPacketsSentSinceLastProcessorYield;

        #endregion

        #region Reception

        /// <summary>
        /// Incoming DATA chunks keyed by TSN, held until their messages are delivered. It also
        /// tracks the cumulative ACK, produces the SACK chunk and applies FORWARD TSN.
        /// </summary>
        private ReceiveDataQueue _ReceiveDataQueue;

        /// <summary>
        /// SCTP scheduled item used for sending INIT or COOKIE ECHO chunks.
        /// This scheduled item is tracked for premature cancellation.
        /// </summary>
        private ScheduledItem _InitiationControlChunkScheduledItem;

        #endregion

        #endregion

        #region Properties

        /// <summary>
        /// Gets or sets max message size.
        /// </summary>
        public long MaxMessageSize
        {
            get
            {
                return _MaxMessageSize;
            }
            set
            {
                _MaxMessageSize = value;
            }
        }

        /// <summary>
        /// Sends the specified message.
        /// </summary>
        /// <param name="message">Message.</param>
        /// <returns><c>null</c>, if data was queued, the error otherwise.</returns>
        public Error SendData(Message message)
        {
            // Validation comes before any state is touched. A null message or a null or empty
            // payload is reported through the returned Error with SctpNoPayloadData; nothing is
            // thrown.
            if (message == null || message.Payload == null || message.Payload.Length == 0)
            {
                return new Error(ErrorCode.SctpNoPayloadData, new Exception("SCTP payload cannot be null or empty."));
            }
			// The limit applies only after MaxMessageSize has been set; with the default
			// Transport.Unset (-1) any size passes. Oversized messages also get the
			// SctpNoPayloadData code.
			if (message.Payload.Length > MaxMessageSize && MaxMessageSize != Transport.Unset)
			{
				return new Error(ErrorCode.SctpNoPayloadData, new Exception(string.Format("Message size transmitted over Data Stream is greater than the peer is willing to receive. Message size: {0} bytes. Maximum message size peer is willing to receive: {1} bytes.", message.Payload.Length.ToString(), MaxMessageSize.ToString())));
			}
            // The payload bytes and message fields are read before the lock is taken, so only
            // queue and TCB work happens while it is held.
            byte[] payload = message.Payload.ToArray();
            bool unordered = message.Unordered;
            int streamId = message.StreamId;
            long payloadType = message.PayloadType;

            lock (_StateLock)
            {
                // Stream ids are zero-based: with 3 outbound streams, ids 0, 1 and 2 pass and 3 is
                // rejected. The count can shrink during the handshake when the peer accepts fewer
                // inbound streams.
                if (streamId > _TCB.OutboundStreams.Count - 1)
                {
                    return new Error(ErrorCode.SctpUnsupportedStream, new Exception(string.Format("SCTP: Communication on an unsupported SCTP stream {0}.", streamId.ToString())));
                }

                // New messages are accepted only in Established. BuildSctpPacket may still send
                // chunks that are already queued while in CookieEchoed or Closing.
                if (this._InnerState != TcbState.Established)
                {
                    return new Error(ErrorCode.SctpInvalidState, new Exception(string.Format("SCTP: Communication is only allowed in the Established state. Sctp transport is in {0} state.", State.ToString())));
                }

                ByteCollection collection = new ByteCollection(payload);

                // Splits the payload into DATA chunks of at most 950 bytes of user data. Example:
                // a 2000-byte payload gives three chunks covering bytes 0-949, 950-1899 and
                // 1900-1999. Only the first has the beginning flag, only the third the ending
                // flag, and they take consecutive TSNs N, N+1, N+2.
                bool isFirst = true;
                bool isLast = false;
                int start = 0;
                int length = Math.Min(collection.Count, 950);

                while (!isLast)
                {
                    // The loop ends when the remaining bytes fit in the current slice. For a
                    // 1900-byte payload the first pass has length 950 against 1900 remaining, so
                    // it is not last; the second pass has length 950, equal to 1900-950, so it is
                    // marked last. A payload of exactly 950 bytes gives a single chunk that is
                    // both first and last.
                    if (length == collection.Count - start)
                    {
                        isLast = true;
                    }
                    if (_log.IsVerboseEnabled)
                    {
                        _log.Debug(string.Format("Adding a new DATA chunk with TSN {0} to the outgoing queue at {1}.", _TCB.NextTsnToSend.ToString(), Scheduler.GetCurrentTime().ToString()));
                    }
                    Stream s = _TCB.OutboundStreams.GetStream(streamId);
                    // Every fragment carries the stream's current NextSsn, because the SSN
                    // advances once per message, below, and not once per fragment.
                    DataChunk dChunk = new DataChunk(unordered, isFirst, isLast, _TCB.NextTsnToSend, streamId, s.NextSsn, payloadType, collection.GetRange(start, length), isLast);
                    // Each fragment keeps a reference to its Message, so success or failure can be
                    // raised on it when the fragment is acknowledged or dropped.
                    dChunk.Message = message;
                    dChunk.Acked = false;
                    isFirst = false;

                    // The chunk is only queued here. Transmission happens in
                    // ProcessOutgoingQueueLoop after the Trigger below.
                    _SendDataQueue.Add(dChunk);

                    // Moves to the next slice. After the last slice the length becomes 0, but
                    // isLast has already ended the loop.
                    start += length;
                    length = Math.Min(collection.Count - start, 950);
                    //increment to the next TSN after putting it as one of the values in the DATA chunk:
                    _TCB.NextTsnToSend = DataChunk.IncrementTSN(_TCB.NextTsnToSend); 
                }
                // An ordered message uses one SSN, advanced after all its fragments are queued.
                // Unordered messages leave NextSsn alone, matching the receive side, which checks
                // the SSN only for ordered chunks.
                if (!unordered)
                {
                    Stream s = _TCB.OutboundStreams.GetStream(streamId);
                    s.NextSsn = DataChunk.IncrementSSN(s.NextSsn);
                }

                // Asks the scheduler to run the send loop promptly; the loop takes the same
                // _StateLock once it runs.
                _Scheduler.Trigger(_OutgoingQueueScheduledItem);
            }

            // null means the message was accepted into the send queue, not that it was delivered.
            // Delivery is reported later through the message's success or failure callbacks.
            return null;
        }

        /// <summary>
        /// Gets support for partial reliability extension.
        /// </summary>
        public bool LocalSupportsPartialReliabilityExtension
        {
            get
            {
                // Throws instead of returning a default when there is no TCB. The constructor
                // always creates one and installs PR parameters set to false.
                if (_TCB != null)
                {
                    PartialReliabilitySupportParameters Parameters = _TCB.PartialReliabilitySupport;
                    // Missing parameters read as unsupported.
                    return (Parameters != null ? Parameters.PartialReliabilitySupportedByThisEndpoint : false);
                }
                throw new Exception("SCTP: TCB is not set, cannot get support for partial reliability extension.");
            }
            set
            {
                if (_TCB != null)
                {
                    PartialReliabilitySupportParameters Parameters = _TCB.PartialReliabilitySupport;
                    // When the TCB already has parameters, as the constructor ensures, the flag is
                    // changed in place. RespondWithINIT_ACK and RespondWithCOOKIE_ECHO read it
                    // through the getter to decide whether partial reliability is negotiated.
                    if (Parameters != null)
                    {
                        Parameters.PartialReliabilitySupportedByThisEndpoint = value;
                    }
                    else
                    {
                        Parameters = new PartialReliabilitySupportParameters(value);
                    }
                }
                else
                {
                    throw new Exception("SCTP: TCB is not set, cannot set support for partial reliability extension.");
                }
            }
        }

        /// <summary>
        /// Gets the error.
        /// </summary>
        /// <value>
        /// The error.
        /// </value>
        public Error Error { get; private set; }

        /// <summary>
        /// Get the ID of the SCTP stream.
        /// </summary>
        public string Id { get; private set; }

        /// <summary>
        /// Value to indicate unset values for NextChunkTSNToSend and NextChunkTSNExpected
        /// </summary>
        public static int Unset
        {
            get
            {
                // Shared sentinel -1. MaxMessageSize and the loop's timers use it; it equals
                // ScheduledItem.Unset only if that constant is also -1.
                return -1;
            }
        }

        /// <summary>
        /// Port
        /// </summary>
        public int Port { get; set; }

        /// <summary>
        /// The inner transport.
        /// </summary>
        /// <value></value>
        internal BundleTransport InnerTransport
        {
            get
            {
                return _InnerTransport;
            }
            set
            {
                // Assigning the same instance changes nothing; any other value, including null, is
                // stored.
                if (ReferenceEquals(_InnerTransport, value) == false)
                {
                    _InnerTransport = value;
                }
            }
        }

        /// <summary>
        /// Gets a value indicating whether the instance is closed.
        /// </summary>
        public bool IsClosed
        {
            get
            {
                // New counts as closed, so a transport that was never started reports IsClosed as
                // true. Failing, Connecting and Connected count as open.
                if (State == TransportState.Closed || State == TransportState.Closing ||
                    State == TransportState.Failed || State == TransportState.New)
                {
                    return true;
                }
                return false;
            }
        }

        private bool _Active
        {
            get
            {
                // Active means a handshake is running, the association is connected, or it is
                // closing. Start uses this to ignore repeated calls; New, Closed, Failing and
                // Failed allow a fresh start.
                if (State == TransportState.Closing || State == TransportState.Connected ||
                    State == TransportState.Connecting)
                {
                    return true;
                }
                return false;
            }
        }

        /// <summary>
        /// Gets or sets the state.
        /// </summary>
        private TcbState _InnerState
        {
            get
            {
                // With no TCB the association reads as never opened.
                lock (_StateLock)
                {
                    if (_TCB != null)
                    {
                        return _TCB.State;
                    }
                    return TcbState.ClosedNeverOpened;
                }
            }
            set
            {
                lock (_StateLock)
                {
                    // Writing the current state again does nothing, so OnStateChange fires only on
                    // real transitions. The handler runs synchronously while _StateLock is held.
                    if (_TCB != null && value != _TCB.State)
                    {
                        _TCB.State = value;
                        if (_log.IsVerboseEnabled)
                        {
                            _log.Verbose(string.Format("SCTP: Moving into the {0} state at {1}.", value.ToString(), Scheduler.GetCurrentTime().ToString()));
                        }
                        else
                        {
                            _log.Debug(string.Format("SCTP: Moving into the {0} state.", value.ToString()));
                        }
                        // Copies the delegate to a local first, so the null check and the call use
                        // the same subscriber list.
                        var handler = OnStateChange;
                        if (handler != null)
                        {
                            handler(this);
                        }
                    }
                }
            }
        }

        private bool _CanSendDataChunksInState
        {
            get
            {
                // DATA may go out in CookieEchoed and Closing as well as Established. These are
                // the same three states in which the receive path accepts DATA, SACK and FORWARD
                // TSN.
                return _InnerState == TcbState.Established ||
                    _InnerState == TcbState.Closing ||
                    _InnerState == TcbState.CookieEchoed;
            }
        }

        #endregion

        /// <summary>
        /// Returns the state of the underlying SCTP association.
        /// </summary>
        /// <value></value>
        public TransportState State
        {
            get
            {
                // Maps the internal TcbState onto the public TransportState. CookieWait and
                // CookieEchoed both read as Connecting, and ClosedNeverOpened or a missing TCB
                // reads as New.
                lock (_StateLock)
                {
                    if (_TCB != null)
                    {
                        if (_TCB.State == TcbState.ClosedNeverOpened)
                        {
                            return TransportState.New;
                        }
                        else if (_TCB.State == TcbState.Failed)
                        {
                            return TransportState.Failed;
                        }
                        else if (_TCB.State == TcbState.Closed)
                        {
                            return TransportState.Closed;
                        }
                        else if (_TCB.State == TcbState.Closing)
                        {
                            return TransportState.Closing;
                        }
                        else if (_TCB.State == TcbState.Failing)
                        {
                            return TransportState.Failing;
                        }
                        else if (_TCB.State == TcbState.CookieEchoed)
                        {
                            return TransportState.Connecting;
                        }
                        else if (_TCB.State == TcbState.CookieWait)
                        {
                            return TransportState.Connecting;
                        }
                        else if (_TCB.State == TcbState.Established)
                        {
                            return TransportState.Connected;
                        }
                        else
                        {
                            // Any TcbState not listed above throws. A new TcbState value therefore
                            // needs a mapping here before State can be read in it.
                            throw new Exception(string.Format("SCTP: unknown TCB state {0}.", _TCB.State.ToString()));
                        }
                    }
                    else
                    {
                        return TransportState.New;
                    }
                }
            }
        }

        /// <summary>
        /// Initiates creation of an SCTP Association. This is a non-blocking method.
        /// </summary>
        public void Start()
        {
            lock (_StateLock)
            {
                // While Connecting, Connected or Closing, Start does nothing. Otherwise it re-adds
                // the send loop, hooks the receive handlers and calls Initiate, which itself
                // proceeds only from Closed, Failed or ClosedNeverOpened.
                if (_Active == false)
                {
                    _Scheduler.Add(_OutgoingQueueScheduledItem);
                    // Reads the DTLS transport of each path; a null DTLS transport is skipped.
                    var primaryTransport = _InnerTransport.DtlsTransport;
                    var alternativeTransport = _InnerTransportAlternative != null ? _InnerTransportAlternative.DtlsTransport : null;
                    if (primaryTransport != null)
                    {
                        // Unsubscribing before subscribing keeps at most one
                        // ProcessIncomingSctpPacket registration per DTLS transport, even when
                        // Start runs again after a failure without a Stop in between.
                        primaryTransport.OnReceive -= ProcessIncomingSctpPacket;
                        primaryTransport.OnReceive += ProcessIncomingSctpPacket;
                    }
                    if (alternativeTransport != null)
                    {
                        alternativeTransport.OnReceive -= ProcessIncomingSctpPacket;
                        alternativeTransport.OnReceive += ProcessIncomingSctpPacket;
                    }
                    // Initiate queues the INIT, moves to CookieWait and triggers the send loop.
                    Initiate();
                }
            }
        }

        /// <summary>
        /// Occurs when a new message is received over the SCTP stream.
        /// </summary>
        public Action1<Message> OnMessage { get; set; }

        /// <summary>
        /// Occurs when the state property changes.
        /// </summary>
        public event Action1<Transport> OnStateChange;

        private void StopAllDataChunkTransmission()
        {
            lock (_StateLock)
            {
                // Takes a snapshot of the queued TSNs so the loop can read each chunk before the
                // queue is emptied below.
                long[] tsns = this._SendDataQueue.Tsns;

                //raise a delivery failure for the ending chunk of every queued message.
                foreach (long tsn in tsns)
                {
                    DataChunk dataChunk = this._SendDataQueue.GetChunk(tsn);
                    // Failure is raised once per message by acting only on its ending fragment.
                    // The text states whether that fragment had been acknowledged.
                    if (dataChunk.Ending)
                    {
                        Message msg = dataChunk.Message;
                        if (msg != null)
                        {
                            msg.RaiseFailure(new Exception(string.Format("SCTP: message delivery not acknowledged before shutdown. Chunk TSN {0}, chunk status: {1}acknowledged.", dataChunk.Tsn.ToString(), dataChunk.Acked ? "" : "not ")));
                        }
                    }
                }

                // Discards every queued DATA chunk, acknowledged or not.
                this._SendDataQueue.RemoveAll();

                if (_Scheduler != null)
                {
                    // Takes the send loop off the scheduler; Start re-adds it.
                    _Scheduler.Remove(_OutgoingQueueScheduledItem);
                }
            }

            // Resets association counters after the queue is emptied. It runs after the inner lock
            // block, although both callers in this class already hold _StateLock.
            this._TCB.ResetAssociationState();
        }

        private void StopAllControlChunkTransmission()
        {
            // Drops pending control chunks, including an INIT or COOKIE ECHO that has not been
            // sent yet.
            _SendControlChunkQueue.RemoveAll();

            if (_Scheduler != null)
            {
                // Cancels the INIT or COOKIE ECHO resend item, so no retransmission and no
                // InitializationFailure follows the shutdown.
                _Scheduler.Remove(_InitiationControlChunkScheduledItem);
            }
        }

        private void CloseOnFailure(Exception ex)
        {
            // Stores the cause as Error with SctpInternalError, then passes through Failing to
            // Failed. Both steps go through the _InnerState setter, so OnStateChange fires twice
            // and subscribers see Failing while the queues are cleared.
            lock (_StateLock)
            {
                _log.Debug("SCTP: Failure occurred. Proceeding to Close the SCTP Association.");

                this.Error = new Error(ErrorCode.SctpInternalError, ex);

                this._InnerState = TcbState.Failing;

                this.StopAllDataChunkTransmission();
                this.StopAllControlChunkTransmission();

                this._InnerState = TcbState.Failed;

                _log.Debug("SCTP: Association shut down.");

                //finish closing
                this._InnerTransport = null;
            }
        }

        /// <summary>
        /// Shuts down the SCTP Association.
        /// </summary>
        public void Stop()
        {
            lock (_StateLock)
            {
                // Runs from any state except Closed and Closing, including New and Failed.
                if (State != TransportState.Closed && State != TransportState.Closing)
                {
                    _log.Debug("SCTP: Association shutdown");
                    
                    // Passes through Closing to Closed, and OnStateChange fires for each step.
                    // StopAllDataChunkTransmission raises failure on every queued message before
                    // the handlers are removed.
                    this._InnerState = TcbState.Closing;

                    this.StopAllDataChunkTransmission();

                    this.StopAllControlChunkTransmission();

                    var primaryTransport = _InnerTransport != null ? _InnerTransport.DtlsTransport : null;
                    var alternativeTransport = _InnerTransportAlternative != null ? _InnerTransportAlternative.DtlsTransport : null;
                    if (primaryTransport != null)
                    {
                        // Unhooks from both DTLS transports, so no more datagrams reach
                        // ProcessIncomingSctpPacket.
                        primaryTransport.OnReceive -= ProcessIncomingSctpPacket;
                    }
                    if (alternativeTransport != null)
                    {
                        alternativeTransport.OnReceive -= ProcessIncomingSctpPacket;
                    }

                    //finish closing
                    this._InnerState = TcbState.Closed;
                    // With both transports dropped, later Dispatch calls send nothing.
                    this._InnerTransport = null;
                    this._InnerTransportAlternative = null;
                }
            }
        }

        /// <summary>
        /// Pipes the buffer to the inner transport.
        /// </summary>
        /// <param name="buffer">Buffer.</param>
        private void Dispatch(DataBuffer buffer)
        {
            // Reads the property once, so a concurrent switch or a null assignment cannot change
            // it between the check and the send.
            var innerTransport = InnerTransport;
            if (innerTransport != null)
            {
                var t = innerTransport.DtlsTransport;
                // A closed DTLS transport drops the buffer without logging, and a missing one is
                // logged at debug level. Exceptions from Send are swallowed, so only the resend,
                // retransmission and SACK timers bring lost data back.
                if (t != null && t.IsClosed == false)
                {
                    try
                    {
                        t.Send(buffer);
                    }
                    catch (Exception)
                    {
                    }
                }
                else if (t == null)
                {
                    Log.Debug("Cannot send SCTP message: DTLS transport is not set.");
                }
            }
        }

        internal void SwitchToAlternativeInternalTransport()
        {
            // Later sends use the alternative transport; Start already hooked receive handlers on
            // both. A null alternative stops all sending.
            this.InnerTransport = _InnerTransportAlternative;
        }

        private int GetT3TimerExtension()
        {
            // Fixed value 1000. It is added to now to push the retransmission deadline after each
            // pass that resends, and it caps the send loop interval in the constructor.
            return 1000; //1 sec minimum for local communication
        }

        //Sending
        private void ProcessOutgoingQueueLoop(ScheduledItem item)
        {
            // Removes itself first, so each scheduling runs the loop once. The end of this method
            // re-adds it with a computed delay when a timer is pending.
            _Scheduler.Remove(item);

            // Packets are built under the lock but sent after it is released, so network sends
            // never hold _StateLock.
            var packets = new List<Packet>();

            DataChunk[] SackedChunks = null;
            try
            {
                lock (_StateLock)
                {
                    // now is read once and reused for every deadline test in this phase.
                    // _DataRetransmission becomes true only when a retransmission deadline is set
                    // (not -1) and has passed. The combined flag below is true when unsent data
                    // exists and Cwnd is within MaximumStaticCongestionWindow, or when sent data
                    // is still unacknowledged and retransmission is due.
                    long now = Scheduler.GetCurrentTime();

                    //activate chunks that were watiting for mid-loop processing; i.e. any new SACKs that we've received
                    if (_TCB.FreshestReceivedSack != null)
                    {
                        // Applies the newest SACK stored by the receive path. The chunks it
                        // acknowledges are kept, so success can be raised after this pass's
                        // packets are dispatched.
                        SackedChunks = _SendDataQueue.ProcessSackChunk(_TCB.FreshestReceivedSack);
                    }

                    //decide whether we want to retransmits
                    _DataRetransmission = (_TCB.EarliestAllowedRetransmissionTime != -1 && _TCB.EarliestAllowedRetransmissionTime < now);

                    //Processed any pending new SACK stuff, now let's prepare packets for more processing
                    //Replaces RFC3758 - PR-SCTP-10
                    bool resendDataAndForewardTSNWhenTimerExpires = ((_SendDataQueue.NonsentDataAvailable &&
                                                                      _SendDataQueue.Cwnd <= _TCB.MaximumStaticCongestionWindow) ||
                                                                       (!_SendDataQueue.AllSentAcked && _DataRetransmission &&
                                                                        _SendDataQueue.Count > 0));

                    // When sending is due and a FORWARD TSN exists, it is queued now if no
                    // duplicate requests were counted. Otherwise it is deferred by 500 through
                    // PutForwardTsnOntoControlChunkQueue, which also resets the duplicate count.
                    if (resendDataAndForewardTSNWhenTimerExpires)
                    {
                        if (_TCB.MostRecentOutgoingForwardTsnChunk != null)
                        {
                            if (_TCB.NumberOfDuplicateForwardTsnRequests == 0)
                            {
                                _SendControlChunkQueue.Enqueue(_TCB.MostRecentOutgoingForwardTsnChunk);
                            }
                            else
                            {
                                // RFC3758, section 3.5 Forward TSN Processing 
                                // (4) b)	Start of one RTT delay before requesting receiver to advance the Cumulative TSN Ack </para>
                                // (present_time))) support call to forward tsn forced after T3-rtx.

                                ScheduledItem fTsnFN = new ScheduledItem(PutForwardTsnOntoControlChunkQueue, 500, ScheduledItem.Unset, ScheduledItem.Unset, ScheduledItem.Unset);
                                _TCB.SendForwardTsnScheduledItem = fTsnFN;
                                _Scheduler.Add(fTsnFN);
                            }
                        }
                    }
                    else if (_TCB.MostRecentOutgoingForwardTsnChunk != null)
                    {
                        // With nothing due to send, a pending FORWARD TSN is still scheduled after
                        // 500. The item is stored on the TCB as SendForwardTsnScheduledItem and
                        // cleared when it fires.
                        ScheduledItem forwardTsnFiresAfterRTT = new ScheduledItem(PutForwardTsnOntoControlChunkQueue, 500,
                            ScheduledItem.Unset, ScheduledItem.Unset, ScheduledItem.Unset);
                        _TCB.SendForwardTsnScheduledItem = forwardTsnFiresAfterRTT;
                        _Scheduler.Add(forwardTsnFiresAfterRTT);
                    }

                    // The constructor sets MaximumStaticCongestionWindow to 500, so a Cwnd of 450
                    // or more makes every DATA chunk packed in this pass request an immediate
                    // SACK; the flag becomes BuildSctpPacket's requestSACKImmediately.
                    bool makePacketSmall = (_SendDataQueue.Cwnd >= (_TCB.MaximumStaticCongestionWindow * 0.9f));

                    // Packet building starts when a control chunk is queued, when data is due, or
                    // when a SACK is owed and its deadline has passed. The non-short-circuit |
                    // evaluates every operand.
                    bool packetbuilderTriggered = _SendControlChunkQueue.Count > 0 | resendDataAndForewardTSNWhenTimerExpires
                        | (_TCB.EarliestAllowedSackSendTime != ScheduledItem.Unset && _TCB.EarliestAllowedSackSendTime < now && _TCB.SackCounter > 0);

                    // Once the retransmission deadline has passed it is pushed to now + 1000. An
                    // unset deadline of -1 is also below now, so the first send of new data starts
                    // the timer: now 5000 gives 6000. A deadline still in the future is left
                    // alone.
                    if (resendDataAndForewardTSNWhenTimerExpires && _TCB.EarliestAllowedRetransmissionTime < now)
                    {
                        _TCB.EarliestAllowedRetransmissionTime = now + GetT3TimerExtension();
                    }

                    if (_SendDataQueue.Count > 0)
                    {
                        // Restarts the cursor at the oldest unacknowledged chunk, so
                        // retransmissions begin at the front of the window.
                        _NextDataChunkToBeExaminedForSending = _SendDataQueue.GetFirstUnAcked();
                    }

                    Packet packet = null;
                    while (packetbuilderTriggered)
                    {
                        // Each call builds at most one packet and reports whether another is
                        // likely. A call can produce null when nothing fit, and the loop still
                        // continues while the result is true.
                        packetbuilderTriggered = BuildSctpPacket(out packet, makePacketSmall);
                        if (packet != null)
                        {
                            packets.Add(packet);
                        }
                    }
                }

                foreach (var packet in packets)
                {
                    // Before each dispatch the counter is checked; when it is zero or more the
                    // thread sleeps through ManagedThread.Sleep(1) and the counter goes back to
                    // zero, which spaces out consecutive packets.
                    if (_NumberOfPacketsSentSinceLastProcessorYield >= 0)
                    {
                        ManagedThread.Sleep(1);
                        _NumberOfPacketsSentSinceLastProcessorYield = 0;
                    }
                    else
                    {
                        _NumberOfPacketsSentSinceLastProcessorYield++;
                    }
                    // Each packet is serialized and wrapped, and Dispatch ignores send errors.
                    Dispatch(DataBuffer.Wrap(packet.GetBytes()));
                }

                //Signal to DTLSPlugin/other users of transport that SCTP datagram is delivered
                //Note: this is not precisely successful DTLS datagram transmission. Basically if this line calls (8 times out of ten)
                //     DTLS record containing SCTP packet has been properly sent, otherwise it has been probably resent, which the other party
                //     may or many not have received
                //There will be success message called for all the messages at once instead of just chunks marked 
                //     beggining at the beginning of this method; this is consistent
                //     with a bundling strategy. The application layer signal provides delivery of all bundled datagrams at once
                if (SackedChunks != null)
                {
                    // Success is raised for each acknowledged chunk that carries a Message, after
                    // this pass's packets are dispatched and outside the lock.
                    foreach (var chunk in SackedChunks)
                    {
                        var msg = chunk.Message;
                        if (msg != null)
                        {
                            msg.RaiseSuccess();
                        }
                    }
                }

                packets.Clear();

                lock (_StateLock)
                {
                    long now = Scheduler.GetCurrentTime();
                    // Second phase: decide when to run again. Unset means the loop is not
                    // rescheduled.
                    int nextTimeout = ScheduledItem.Unset;

                    if (_SendDataQueue.Count > 0)
                    {
                        // The retransmission wait is clamped at zero: a deadline of 6000 at now
                        // 5200 gives 800, and a past deadline gives 0.
                        nextTimeout = (int)(Math.Max(_TCB.EarliestAllowedRetransmissionTime - now, 0));
                    }

                    if (_TCB.SackCounter > 0)
                    {
                        if (_TCB.EarliestAllowedSackSendTime != ScheduledItem.Unset)
                        {
                            // The SACK deadline competes with the retransmission wait and the
                            // smaller one wins: retransmission in 800 and SACK in 300 give 300.
                            // With no data queued, the SACK wait is used alone.
                            int sackTimeout = (int)Math.Max(_TCB.EarliestAllowedSackSendTime - now, 0);
                            if (nextTimeout > ScheduledItem.Unset)
                            {
                                nextTimeout = Math.Min(nextTimeout, sackTimeout);
                            }
                            else
                            {
                                nextTimeout = sackTimeout;
                            }
                        }
                    }

                    // When neither timer is pending, the item stays off the scheduler until
                    // SendData, the receive path or a timer callback triggers it.
                    if (nextTimeout > ScheduledItem.Unset)
                    {
                        _OutgoingQueueScheduledItem.Delay = nextTimeout;
                        _Scheduler.Add(_OutgoingQueueScheduledItem);
                    }
                }
            }
            catch (Exception ex)
            {
                // Errors are logged only while the association is active or never opened. After
                // closing or failing, exceptions here are dropped without a log entry.
                if (_Active || _InnerState == TcbState.ClosedNeverOpened)
                {
                    _log.Error("SCTP Transport: Could not process outgoing queue.", ex);
                }
            }
        }

        private void PutForwardTsnOntoControlChunkQueue(ScheduledItem item)
        {
            lock (_StateLock)
            {
                // Clears the pending item and the duplicate counter before queueing. On the next
                // pass, with the counter at zero, the send loop queues a FORWARD TSN at once
                // instead of deferring again.
                _TCB.SendForwardTsnScheduledItem = null;
                _TCB.NumberOfDuplicateForwardTsnRequests = 0;

                ForwardTsnChunk forwardTSN = _TCB.MostRecentOutgoingForwardTsnChunk;
                if (forwardTSN != null)
                {
                    // Sends whatever FORWARD TSN the TCB holds when this fires, which may be newer
                    // than the one present when the delay was scheduled.
                    _SendControlChunkQueue.Enqueue(forwardTSN);
                    _Scheduler.Trigger(_OutgoingQueueScheduledItem);
                }
            }
        }

        /// <summary>
        /// Builds the SCTP packet.
        /// </summary>
        /// <returns><c>true</c>, if we expect to need to send another packet (i.e. the packet GC is likely to be full), <c>false</c> otherwise.</returns>
        /// <param name="packet">Packet.</param>
        private bool BuildSctpPacket(out Packet packet, bool requestSACKImmediately)
        {
            //asuume we won't need to resend, will be proven false if we add anything to schedule tracker
            ScheduledItem resendScheduledItem = null;

            //assume > 0, should be updated later
            long verificationTag = _TCB.PeerVerificationTag;
            // The header tag defaults to the peer's tag from the TCB. It is replaced below only
            // for INIT ACK, whose peer tag exists only inside the state cookie because the
            // association has not adopted it yet.
            if (_log.IsVerboseEnabled)
            {
                _log.Verbose(string.Format("Building outgoing SCTP packet. Peer verification tag is set to {0}.", verificationTag.ToString()));
            }

            // Chunks go on the wire in the order added: at most one control chunk (plus an ERROR
            // bundled after COOKIE ECHO), then a SACK, then DATA.
            List<Chunk> chunksToPutOnWire = new List<Chunk>();

            //Can add more chunks?
            bool weThinkWeCanAddStuff = true;

            //Potentially, want a second packet?
            bool itLooksLikeThereWillBeMore = false;

            //lock (_StateLock)'d because we are retrieving object from synchronized queue just to send over the wire

            lock (_StateLock)
            {
                // After we have sent COOKIE ACK and have data queued, but no DATA, SACK or FORWARD
                // TSN from the peer has set RemoteLikelyInConnectedState, a packet is started even
                // with an empty control queue, so a COOKIE ACK can be repeated ahead of the data.
                bool weWantToBootSocialization = (!_TCB.RemoteLikelyInConnectedState && _SendDataQueue.Count > 0 &&
                    State == TransportState.Connected && _TCB.CookieAckSent);
                {
                    if (_SendControlChunkQueue.Count > 0 | weWantToBootSocialization)
                    {
                        // Only one control chunk per packet; if more remain, the return value
                        // below asks for another packet.
                        ControlChunk controlChunk = _SendControlChunkQueue.Dequeue();

                        //it is possible when forcing COOKIE ACK and closing that we don't want to send anything!!
                        if (controlChunk == null && weWantToBootSocialization)
                        {
                            //boot in case we'll need to:
                            if (!_TCB.RemoteLikelyInConnectedState && _SendDataQueue.Count > 0 &&
                                    State == TransportState.Connected)
                            {
                                // Extra COOKIE ACK, repeated on each pass until the peer's traffic
                                // sets RemoteLikelyInConnectedState.
                                controlChunk = new CookieAckChunk();
                            }
                        }
                        else if (controlChunk.Type == ChunkType.InitiationAck)
                        {
                            // Uses the peer tag stored in the cookie that RespondWithINIT_ACK
                            // built, because _TCB.PeerVerificationTag is set only when that cookie
                            // is echoed back.
                            verificationTag = ((InitAckChunk)controlChunk).StateCookieChunk.StateCookie.PeerVerificationTag;
                            if (_log.IsVerboseEnabled)
                            {
                                _log.Verbose(string.Format("Updating peer verification tag to {0}.", verificationTag.ToString()));
                            }
                        }
                        else if (controlChunk.Type == ChunkType.CookieAck)
                        {
                            // Recorded so the condition above can repeat COOKIE ACK ahead of data.
                            _TCB.CookieAckSent = true;
                        }

                        if (_log.IsVerboseEnabled)
                        {
                            _log.Verbose(string.Format("Outgoing SCTP packet will contain control chunk of type {0}.", ((int)controlChunk.Type).ToString()));
                        }

                        // A control chunk that reports it cannot bundle with DATA and SACK clears
                        // this flag. The SACK and DATA steps below then request another packet
                        // instead of adding to this one.
                        weThinkWeCanAddStuff &= controlChunk.CanBundleWithDataAndSackChunks;
                        chunksToPutOnWire.Add(controlChunk);

                        if (resendScheduledItem == null)
                        {
                            // Keeps the first resend item seen, so the finished packet's bytes can
                            // be stored in it for retransmission. In this class only INIT and
                            // COOKIE ECHO carry one.
                            resendScheduledItem = controlChunk.ResendScheduledItem;
                        }

                        //rule for bundling: COOKIE_ECHO + ERROR message bundled if small enough => magical RFC that contradicts RFC2960
                        if (controlChunk.Type == ChunkType.CookieEcho && _ErrorToCombineWithCookieEcho != null &&
                            ((controlChunk.GetBytes().Length + _ErrorToCombineWithCookieEcho.GetBytes().Length) <= 1050))
                        {
                            // Bundled only when the two serialized chunks total 1050 bytes or
                            // less. Otherwise the ERROR stays pending and is queued separately
                            // once COOKIE ACK arrives.
                            chunksToPutOnWire.Add(_ErrorToCombineWithCookieEcho);
                            _ErrorToCombineWithCookieEcho = null;
                        }
                        if (_SendControlChunkQueue.Count > 0)
                        {
                            itLooksLikeThereWillBeMore = true;
                        }

                        //process SACKs if packet not dispatched, or at this moment we want to
                        //send a SACK immediately by setting .EarliestAllowedSackSendTime
                    }

                    //sack counter used (and cleared) here, should this code object exist

                    int roughPacketSize = 0;
                    // A SACK is added only when one is owed (SackCounter > 0) and its deadline has
                    // passed. Adding it clears both the counter and the deadline.
                    if (_TCB.EarliestAllowedSackSendTime != ScheduledItem.Unset && _TCB.EarliestAllowedSackSendTime < Scheduler.GetCurrentTime() && _TCB.SackCounter > 0)
                    {
                        if (weThinkWeCanAddStuff)
                        {
                            foreach (var chunk in chunksToPutOnWire)
                            {
                                // Running size estimate of the chunks already in the packet; the
                                // common header is not counted.
                                roughPacketSize += chunk.GetBytes().Length;
                            }

                            SackChunk sackChunk = null;
                            lock (_StateLock)
                            {
                                sackChunk = _ReceiveDataQueue.SackChunk;
                            }

                            // The SACK is serialized with 1050 as its argument and added only if
                            // the estimate plus its length stays below 1050. Example: 900 bytes of
                            // control chunks plus a 200-byte SACK gives 1100, so the SACK waits
                            // for the next packet and a further packet is requested.
                            if ((roughPacketSize + sackChunk.GetBytes(1050).Length) < 1050)
                            {
                                _TCB.SackCounter = 0;
                                if (_log.IsVerboseEnabled)
                                {
                                    _log.Verbose(string.Format("SCTP: Adding {0} to outgoing packet.", sackChunk.ToString()));
                                }
                                chunksToPutOnWire.Add(sackChunk);
                                _TCB.EarliestAllowedSackSendTime = ScheduledItem.Unset;
                            }
                            else
                            {
                                itLooksLikeThereWillBeMore = true;
                            }
                        }
                        else
                        {
                            itLooksLikeThereWillBeMore = true;
                        }
                    }
                    //if we can send data here; need until we hit the end of the send data queue
                    if ((_SendDataQueue.Count > 0 && _CanSendDataChunksInState))
                    {
                        if (weThinkWeCanAddStuff)
                        {
                            foreach (var chunk in chunksToPutOnWire)
                            {
                                roughPacketSize += chunk.GetBytes().Length;
                            }

                            // Packs DATA from the cursor until a chunk is not eligible or would
                            // bring the estimate to 1050 or more.
                            bool finished = false;
                            while (!finished && _NextDataChunkToBeExaminedForSending != null)
                            {
                                // A retransmission is a chunk that has already been sent
                                // (TransmissionTime > 0), is still unacknowledged, and comes up
                                // while the retransmission deadline has passed.
                                bool retransmission = !_NextDataChunkToBeExaminedForSending.Acked && _DataRetransmission &&
                                    _NextDataChunkToBeExaminedForSending.TransmissionTime > 0;

                                // New data means never sent (TransmissionTime < 0) while Cwnd is
                                // still within MaximumStaticCongestionWindow. A full window blocks
                                // new data but not retransmissions.
                                if ((!_NextDataChunkToBeExaminedForSending.Acked && _NextDataChunkToBeExaminedForSending.TransmissionTime < 0 &&
                                     _SendDataQueue.Cwnd <= _TCB.MaximumStaticCongestionWindow) ||//new Data to Send
                                    retransmission)
                                {
                                    int sizeWithChunk = roughPacketSize + _NextDataChunkToBeExaminedForSending.GetBytes().Length;
                                    // Example: an estimate of 100 and a 966-byte chunk give 1066,
                                    // so packing stops and that chunk waits for the next packet of
                                    // the pass.
                                    if (sizeWithChunk < 1050)
                                    {
                                        chunksToPutOnWire.Add(_NextDataChunkToBeExaminedForSending);
                                        // Marks the chunk as transmitted in the queue. The
                                        // TransmissionTime tests above rely on this to tell new
                                        // chunks from sent ones.
                                        _SendDataQueue.MarkChunkTransmitted(_NextDataChunkToBeExaminedForSending);
                                        // Under a nearly full window every packed chunk asks for
                                        // an immediate SACK. Otherwise the flag is cleared on
                                        // non-ending fragments, and ending fragments keep whatever
                                        // flag they already had.
                                        if (requestSACKImmediately)
                                        {
                                            _NextDataChunkToBeExaminedForSending.SackImmediately = true;
                                        }
                                        else if (!_NextDataChunkToBeExaminedForSending.Ending)
                                        {
                                            _NextDataChunkToBeExaminedForSending.SackImmediately = false;
                                        }
                                        roughPacketSize = sizeWithChunk;
                                        // Advances to the next chunk in TSN order; null ends
                                        // packing.
                                        _NextDataChunkToBeExaminedForSending = _SendDataQueue.GetNextChunk(_NextDataChunkToBeExaminedForSending.Tsn);
                                    }
                                    else
                                    {
                                        finished = true;
                                    }
                                }
                                else if (_DataRetransmission)
                                {
                                    // During retransmission, acknowledged chunks are stepped over;
                                    // an unacknowledged chunk that is not eligible stops packing.
                                    if (_NextDataChunkToBeExaminedForSending.Acked)
                                    {
                                        _NextDataChunkToBeExaminedForSending = _SendDataQueue.GetNextChunk(_NextDataChunkToBeExaminedForSending.Tsn);
                                    }
                                    else
                                    {
                                        finished = true;
                                    }
                                }
                                else
                                {
                                    // Outside retransmission, the first ineligible chunk ends
                                    // packing, for example a chunk already sent and waiting for
                                    // its SACK.
                                    finished = true;
                                }
                            }
                            // Predicts another packet only if the chunk where packing stopped
                            // could itself be sent now, using the same new-data and retransmission
                            // tests.
                            if (_NextDataChunkToBeExaminedForSending != null)
                            {
                                if (!_NextDataChunkToBeExaminedForSending.Acked)
                                {
                                    if ((_NextDataChunkToBeExaminedForSending.TransmissionTime < 0 &&
                                        _SendDataQueue.Cwnd <= _TCB.MaximumStaticCongestionWindow)
                                        || (_DataRetransmission && _NextDataChunkToBeExaminedForSending.TransmissionTime > 0))
                                    {
                                        itLooksLikeThereWillBeMore = true;
                                    }
                                    else
                                    {
                                        itLooksLikeThereWillBeMore = false;
                                    }
                                }
                                else
                                {
                                    itLooksLikeThereWillBeMore = false;
                                }
                            }
                        }
                        else
                        {
                            // DATA is waiting but the control chunk forbids bundling, so another
                            // packet is requested.
                            itLooksLikeThereWillBeMore = true;
                        }
                    }
                }
            }//lock (_StateLock)

            // Source and destination ports are both set to Port.
            var sctpHeader = new CommonHeader(Port, Port, verificationTag);

            if (chunksToPutOnWire.Count > 0)
            {
                //create packet, which can be popped out for dispatching later
                packet = new Packet(sctpHeader, chunksToPutOnWire.ToArray());
                // The resend item receives this packet's bytes and only now goes onto the
                // scheduler. INIT and COOKIE ECHO timers therefore start once the first copy is
                // built, and ResendPacket resends exactly these bytes.
                if (resendScheduledItem != null)
                {
                    ((ResendArgs)resendScheduledItem.State).PacketBytes = DataBuffer.Wrap(packet.GetBytes());
                    _Scheduler.Add(resendScheduledItem);
                    resendScheduledItem = null;
                }
            }
            else
            {
                packet = null;
            }
            return itLooksLikeThereWillBeMore;
        }
        #region Receiving
        private bool CheckVerificationTag(Packet packet)
        {
            // The rules depend only on the first chunk. An empty chunk list falls through to the
            // default test: the header tag must equal MyVerificationTag.
            if (packet.Chunks.Length > 0)
            {
                if (packet.Chunks[0].Type == ChunkType.Initiation)
                {
                    // INIT must carry tag 0, because its sender does not know our tag yet.
                    return packet.Header.VerificationTag == 0;
                }
                else if (packet.Chunks[0].Type == ChunkType.Abort)
                {
                    // With the reflected flag set, ABORT and SHUTDOWN COMPLETE carry the peer's
                    // tag; without it, ours.
                    if (((AbortChunk)packet.Chunks[0]).VerificationTagReflected)
                    {
                        return (this._TCB.PeerVerificationTag == packet.Header.VerificationTag);
                    }
                    return (this._TCB.MyVerificationTag == packet.Header.VerificationTag);
                }
                else if (packet.Chunks[0].Type == ChunkType.ShutdownComplete)
                {
                    if (((ShutdownCompleteChunk)packet.Chunks[0]).VerificationTagReflected)
                    {
                        return (this._TCB.PeerVerificationTag == packet.Header.VerificationTag);
                    }
                    return (this._TCB.MyVerificationTag == packet.Header.VerificationTag);
                }
                else if (packet.Chunks[0].Type == ChunkType.CookieEcho)
                {
                    // COOKIE ECHO passes here; RespondWithCOOKIE_ACK compares the header tag with
                    // the tag inside the cookie.
                    return true;
                }
                else if (packet.Chunks[0].Type == ChunkType.ShutdownAck)
                {
                    // SHUTDOWN ACK is rejected while the handshake runs; in other states it falls
                    // through to the default tag test.
                    if (this._InnerState == TcbState.CookieEchoed || this._InnerState == TcbState.CookieWait)
                    {
                        return false;
                    }
                }
            }
            return (this._TCB.MyVerificationTag == packet.Header.VerificationTag);
        }

        private long TranslateIndextoTSN(int index, bool rollover, long start)
        {
            // Maps an offset from start to a TSN in the 32-bit space. Without rollover the sum is
            // returned as is. With rollover, start 4294967290 and index 10 sum to 4294967300,
            // which is above UInt32.MaxValue, so the result wraps to 4294967300 - 4294967295 - 1 =
            // 4.
            if (!rollover)
            {
                return (start + index);
            }
            else
            {
                if ((start + index) <= UInt32.MaxValue)
                {
                    return (start + index);
                }
                else
                {
                    return (((index + start) - UInt32.MaxValue) - 1);
                }
            }
        }

        private int GetNewDataPacketCountTrigger()
        {
            // Number of DATA-carrying packets after which a SACK is due at once; the receive path
            // compares SackCounter with it.
            return 4;
        }

        /// <summary>
        /// Process an incoming datagram that is an SCTP datagram.
        ///	Call this method only for SCTP datagrams, not for other messages
        /// </summary>
        /// <param name="buffer">The SCTP datagram buffer.</param>
        public void ProcessIncomingSctpPacket(DataBuffer buffer)
        {
            // Entry point that Start registers on the DTLS transports' OnReceive. The bool result
            // of the implementation is discarded.
            this.DoProcessIncomingSctpPacket(buffer);
        }

        /// <summary>
        /// Actual implementation for ProcessIncomingSctpPacket.
        /// </summary>
        /// <param name="buffer"></param>
        /// <returns></returns>
        private bool DoProcessIncomingSctpPacket(DataBuffer buffer)
        {
            // Checks run in order: CRC32c over the raw bytes, then parsing, then the verification
            // tag. Any failure drops the datagram and returns false, with no reply sent.
            var data = buffer.ToArray();
            var dataLength = buffer.Length;

            if (_log.IsVerboseEnabled)
            {
                _log.Verbose(string.Format("SCTP Manager received an SCTP packet at {0}", Scheduler.GetCurrentTime().ToString()));
            }

            if (!Packet.VerifyCRC32cChecksum(data, 0, dataLength))
            {
                if (_log.IsVerboseEnabled)
                {
                    _log.Verbose(string.Format("Incoming packet dropped due to invalid CRC32c checksum at {0}", Scheduler.GetCurrentTime().ToString()));
                }
                return false;
            }

            Packet packet = null;
            try
            {
                // Parse exceptions are caught and logged as errors; a null result is logged as a
                // warning.
                packet = Packet.ParseBytes(data,0, dataLength);
            }
            catch (Exception)
            {
                _log.Error("Failed to parse SCTP packets.");

                return false;
            }

            if (packet == null)
            {
                _log.Warn("Could not parse SCTP packets.");
                return false;
            }

            if (!CheckVerificationTag(packet))
            {
                if (_log.IsVerboseEnabled)
                {
                    _log.Verbose(string.Format("SCTP packet contains invalid verification tag. Dropping packet at {0}", Scheduler.GetCurrentTime().ToString()));
                }
                return false;
            }

            bool iteratePacket = true;

            if (packet.Chunks == null)
            {
                iteratePacket = false;
            }

            int chunkIndex = 0;
            int numberOfDataChunksInIncomingSCTPpacket = 0;
            int numberOfDataChunksAddedToSCTPreceptionQueueundergoingProcessing = 0;
            bool atLeastOneSackStateChanged = false;
            // Cumulative TSN from before this packet, used later as the lower bound for
            // reassembly. It is read again after a COOKIE ECHO, because importing the cookie's TCB
            // changes it.
            long origGreatestCumulativeTsnAck = _TCB.GreatestCumulativeTsnReceived;

            // Set when any DATA chunk asks for an immediate SACK or when a FORWARD TSN is not
            // fully applied.
            bool sackImmediately = false;
            List<Chunk> unrecognizedChunksThatShouldBeReportedToSender = new List<Chunk>();
            // Chunks are handled in order. INIT and INIT ACK end the walk, and a COOKIE ECHO that
            // fails also stops it.
            for (; chunkIndex < packet.Chunks.Length && iteratePacket == true; chunkIndex++)
            {
                if (_log.IsVerboseEnabled)
                {
                    var chunk = packet.Chunks[chunkIndex];
                    if (chunk.Type == ChunkType.Data)
                    {
                        var dataChunk = (DataChunk)chunk;
                        _log.Verbose(string.Format("SCTP packet received by manager contains chunk of type {1} with TSN {2}, SSN {3} on the Sctp Stream {4} at {0}.",
                            Scheduler.GetCurrentTime().ToString(), ((int)dataChunk.Type).ToString(), dataChunk.Tsn.ToString(), dataChunk.StreamSequenceNumber.ToString(), dataChunk.StreamIdentifier.ToString()));
                    }
                    else
                    {
                        _log.Verbose(string.Format("SCTP packet received by manager contains chunk of type {1}.", Scheduler.GetCurrentTime().ToString(), ((int)chunk.Type).ToString()));
                    }
                }

                if (packet.Chunks[chunkIndex].Type == ChunkType.Initiation)
                {
                    lock (_StateLock)
                    {
                        // INIT is answered only as the first chunk and only before the association
                        // is established. A repeated INIT during the handshake gets another INIT
                        // ACK that reuses our tag.
                        if (((this._InnerState == TcbState.ClosedNeverOpened || this._InnerState == TcbState.CookieWait || this._InnerState == TcbState.CookieEchoed) &&
                            chunkIndex == 0))
                        {
                            RespondWithINIT_ACK((InitChunk)packet.Chunks[0]);
                        }
                        else
                        {
                            _log.Debug("SCTP: Association not in CLOSED, COOKIE WAIT or COOKIE ECHOED state when INIT received or control chunk not the first in sequence. Stale packet?");
                        }
                    }
                    iteratePacket = false;

                }
                else if (packet.Chunks[chunkIndex].Type == ChunkType.InitiationAck)
                {
                    lock (_StateLock)
                    {
                        // INIT ACK is accepted only in CookieWait and only as the first chunk;
                        // once in CookieEchoed, a repeated INIT ACK is ignored.
                        if ((this._InnerState == TcbState.CookieWait && chunkIndex == 0))
                        {
                            RespondWithCOOKIE_ECHO((InitAckChunk)packet.Chunks[0]);
                        }
                        else
                        {
                            _log.Debug("SCTP: Association not in COOKIE_WAIT state when INIT_ACK received or control chunk not the first in sequence. Stale packet?");
                        }
                    }
                    iteratePacket = false;

                }
                else if (packet.Chunks[chunkIndex].Type == ChunkType.CookieEcho)
                {
                    lock (_StateLock)
                    {
                        // COOKIE ECHO is handled when Connecting, Established or never opened. On
                        // success, later chunks in the same packet, typically DATA, are processed
                        // against the newly imported TCB.
                        if ((State == TransportState.Connecting || this._InnerState == TcbState.Established || 
                            this._InnerState == TcbState.ClosedNeverOpened) && chunkIndex == 0)
                        {
                            if (RespondWithCOOKIE_ACK((CookieEchoChunk)packet.Chunks[0], packet.Header) == false)
                            {
                                iteratePacket = false;
                                continue;
                            }
                            origGreatestCumulativeTsnAck = _TCB.GreatestCumulativeTsnReceived;
                        }
                        else
                        {
                            iteratePacket = false;
                            _log.Debug("SCTP: Cookie received in state other than CLOSED or control chunk not the first in sequence. Stale packet?");
                        }
                    }
                }
                else if (packet.Chunks[chunkIndex].Type == ChunkType.CookieAck)
                {
                    lock (_StateLock)
                    {
                        if (_InnerState == TcbState.CookieEchoed && chunkIndex == 0)
                        {
                            // COOKIE ACK completes our side of the handshake, and the setter fires
                            // OnStateChange with Established. The COOKIE ECHO resend item then
                            // removes itself on its next run, because ResendPacket no longer sees
                            // CookieEchoed.
                            this._InnerState = TcbState.Established;

                            //COOKIE ECHO should always precede DATA if bundled in the same packet
                            if (_ErrorToCombineWithCookieEcho != null)
                            {
                                // An ERROR that could not be bundled with COOKIE ECHO is now sent
                                // as a separate control chunk.
                                _SendControlChunkQueue.Enqueue(_ErrorToCombineWithCookieEcho);
                                _ErrorToCombineWithCookieEcho = null;
                                _Scheduler.Trigger(_OutgoingQueueScheduledItem);
                            }

                            //*DON'T* trigger altering of packet GC here; we don't want to send anything
                            //because, e.g. DATA blocks won't start getting sent right away
                        }
                        else if (this._InnerState != TcbState.CookieEchoed)
                        {
                            // Here and in the next branch the COOKIE ACK is skipped, but later
                            // chunks in the packet are still examined.
                            iteratePacket = true;
                            _log.Debug("SCTP: Cookie_ACK received in state other than SCTPStates.COOKIE_ECHOED. Ignoring the Cookie_ACK chunk. If there are other chunks in the packet, they will be examined.");
                            continue;
                        }
                        else //i.e. chunkIndex != 0
                        {
                            iteratePacket = true;
                            _log.Debug("SCTP: Cookie_ACK control chunk not the first in packet sequence. Droping packet.");
							continue;
                        }
                    }
                }
                else if (packet.Chunks[chunkIndex].Type == ChunkType.ForwardCumulativeTSN)
                {
                    // FORWARD TSN is acted on only when partial reliability is in use for this
                    // association; otherwise it is reported back as unrecognized in an ERROR
                    // chunk. In other states it is ignored without a report.
                    if (_InnerState == TcbState.Established || _InnerState == TcbState.Closing ||
                             _InnerState == TcbState.CookieEchoed)
                    {
                        PartialReliabilitySupportParameters supportParams = _TCB.PartialReliabilitySupport;
                        if (supportParams != null && supportParams.PartialReliabilityUsedInThisAssociation)
                        {
                            this._TCB.RemoteLikelyInConnectedState = true;
                            ForwardTsnChunk forwardTSN = (ForwardTsnChunk)packet.Chunks[chunkIndex];
                            if (_log.IsVerboseEnabled)
                            {
                                _log.Verbose(string.Format("SCTP: Received Forward TSN chunk with the New Cumulative Tsn Ack {0} at {1}", forwardTSN.NewCumulativeTsnAck.ToString(), Scheduler.GetCurrentTime().ToString()));
                            }

                            lock (_StateLock)
                            {
                                // A false result from ProcessForwardTsnChunk forces an immediate
                                // SACK.
                                sackImmediately |= !_ReceiveDataQueue.ProcessForwardTsnChunk(forwardTSN);
                            }
                        }
                        else
                        {
                            _log.Debug("SCTP: remote sent Forward Cumulative TSN chunk, but this party has not enabled support for partial reliability OR PR was not negotiated. Ignoring this chunk and reporting it as unrecognied to the other party.");
                            unrecognizedChunksThatShouldBeReportedToSender.Add(packet.Chunks[chunkIndex]);
                        }
                    }
                }
                else if (packet.Chunks[chunkIndex].Type == ChunkType.Data)
                {
                    // DATA in any other state is dropped uncounted, so it triggers neither a SACK
                    // nor reassembly.
                    if (_InnerState == TcbState.Established || _InnerState == TcbState.Closing
                             || _InnerState == TcbState.CookieEchoed)
                    {
                        numberOfDataChunksInIncomingSCTPpacket++;

                        DataChunk incomingDATAChunk = (DataChunk)packet.Chunks[chunkIndex];
                        sackImmediately |= incomingDATAChunk.SackImmediately;

                        lock (_StateLock)
                        {
                            this._TCB.RemoteLikelyInConnectedState = true;
                            // GreatestReceivedTsn tracks the highest TSN seen, compared in serial
                            // order through CompareTsns.
                            if (DataChunk.CompareTsns(incomingDATAChunk.Tsn, this._TCB.GreatestReceivedTsn) == 1)
                            {
                                this._TCB.GreatestReceivedTsn = incomingDATAChunk.Tsn;
                                if (_log.IsVerboseEnabled)
                                {
                                    _log.Verbose("Updating greatest received TSN to " + this._TCB.GreatestReceivedTsn.ToString());
                                }
                            }
                            // Only TSNs above the cumulative ACK are stored, and each only once.
                            // Duplicates and old TSNs still count in
                            // numberOfDataChunksInIncomingSCTPpacket but not in the added count,
                            // and the two counts feed the SACK decision below.
                            if (DataChunk.CompareTsns(incomingDATAChunk.Tsn, this._ReceiveDataQueue.CumulativeACK) == 1)//ignore TSNs less than cumulativeACK
                            {
                                if (!this._ReceiveDataQueue.ChunkExists(incomingDATAChunk.Tsn))
                                {
                                    numberOfDataChunksAddedToSCTPreceptionQueueundergoingProcessing++;
                                    this._ReceiveDataQueue.Add(incomingDATAChunk);
                                }
                            }
                        }
                    }
                }
                else if (packet.Chunks[chunkIndex].Type == ChunkType.Sack)
                {
                    if (_InnerState == TcbState.Established || _InnerState == TcbState.Closing ||
                        _InnerState == TcbState.CookieEchoed)
                    {
                        this._TCB.RemoteLikelyInConnectedState = true;
                        // Only a SACK that passes the CompareTsns test against the stored one
                        // replaces FreshestReceivedSack. The send loop applies it on its next
                        // pass, which atLeastOneSackStateChanged triggers below.
                        if (this._TCB.FreshestReceivedSack == null || DataChunk.CompareTsns(((SackChunk)packet.Chunks[chunkIndex]).CumulativeTsnAck, this._TCB.FreshestReceivedSack.CumulativeTsnAck) < 2)
                        {
                            if (_log.IsVerboseEnabled)
                            {
                                if (this._TCB.FreshestReceivedSack != null)
                                {
                                    _log.Verbose(string.Format("New SACK received with the cumulative TSN ACK of {1}, while association's cumulative ACK is {2} at {0}",
                                        Scheduler.GetCurrentTime().ToString(), ((SackChunk)packet.Chunks[chunkIndex]).CumulativeTsnAck.ToString(), this._TCB.FreshestReceivedSack.CumulativeTsnAck.ToString()));
                                }
                                else
                                {
                                    _log.Debug(string.Format("New SACK received with the cumulative TSN ACK of {1} at {0}",
                                        Scheduler.GetCurrentTime().ToString(), ((SackChunk)packet.Chunks[chunkIndex]).CumulativeTsnAck.ToString()));
                                }
                            }
                            this._TCB.FreshestReceivedSack = (SackChunk)packet.Chunks[chunkIndex];
                            atLeastOneSackStateChanged = true;
                        }
                    }
                }
                else if (packet.Chunks[chunkIndex].Type == ChunkType.Heartbeat)
                {
                    if (_InnerState == TcbState.Established || _InnerState == TcbState.Closing || _InnerState == TcbState.CookieEchoed)
                    {
                        try
                        {
                            // Replies with a HEARTBEAT ACK that echoes the heartbeat info. Errors
                            // are logged and do not stop processing of the rest of the packet.
                            HeartbeatChunk hbChunk = (HeartbeatChunk)packet.Chunks[chunkIndex];

                            if (_log.IsVerboseEnabled)
                            {
                                _log.Verbose(string.Format("SCTP: Received a heartbeat. Sending HEARTBEAT_ACK at {0}.", Scheduler.GetCurrentTime().ToString()));
                            }
                            //Heartbeat Ack handling
                            HeartbeatAckChunk heartbeatAck = new HeartbeatAckChunk(hbChunk.HeartbeatInfo);
                            if (heartbeatAck != null)
                            {
                                lock (_StateLock)
                                {
                                    _SendControlChunkQueue.Enqueue(heartbeatAck);
                                    _Scheduler.Trigger(_OutgoingQueueScheduledItem);
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            _log.Debug(string.Format("Failure to process incoming SCTP Heartbeats: {0}", ex.ToString()));
                        }
                    }
                    else
                    {
                        if (_log.IsVerboseEnabled)
                        {
                            _log.Verbose(string.Format("SCTP: Received a heartbeat; discarding it because the association is in state {1} at {0}.", Scheduler.GetCurrentTime().ToString(), _InnerState.ToString()));
                        }
                    }
                }
                else if (packet.Chunks[chunkIndex].Type == ChunkType.HeartbeatAck)
                {
                    // HEARTBEAT ACK is only logged; no state changes.
                    if (_log.IsVerboseEnabled)
                    {
                        _log.Verbose(string.Format("SCTP: Received a heartbeat ack at {0}.", Scheduler.GetCurrentTime().ToString()));
                    }
                }
                else if (packet.Chunks[chunkIndex].Type == ChunkType.Abort)
                {
                    // ABORT is only logged; the association state does not change here.
                    if (_log.IsVerboseEnabled)
                    {
                        AbortChunk abort = (AbortChunk)packet.Chunks[chunkIndex];
                        if (abort.ErrorCauses != null)
                        {
                            _log.Verbose(string.Format("SCTP:  Received ABORT from another peer containing {1} error causes at {0}.", Scheduler.GetCurrentTime().ToString(), abort.ErrorCauses.Length.ToString()));
                        }
                        else
                        {
                            _log.Verbose(string.Format("SCTP:  Received ABORT from another peer containing no error causes at {0}.", Scheduler.GetCurrentTime().ToString()));
                        }
                    }
                    else
                    {
                        _log.Debug("SCTP: Received ABORT from another peer.");
                    }
                }
                else if (packet.Chunks[chunkIndex].Type == ChunkType.Error)
                {
                    // ERROR causes can mark partial reliability as unsupported by the peer; see
                    // ProcessError.
                    ProcessError((ErrorChunk)packet.Chunks[chunkIndex]);
                }
            }

            //include unrecognized chunks that are in the Packet object that was created by ParseBytes() method.
            if (packet.UnrecognizedChunksThatShouldBeReportedToSender != null)
            {
                // Adds the chunks the parser flagged for reporting, so one ERROR chunk covers both
                // sources.
                unrecognizedChunksThatShouldBeReportedToSender.AddRange(packet.UnrecognizedChunksThatShouldBeReportedToSender);
            }

            //last thing in SCTP packet is to send ERROR chunk for unrecognized chunks
            if (unrecognizedChunksThatShouldBeReportedToSender.Count > 0)
            {
                Chunk[] UnrecognizedChunksTalkBack = unrecognizedChunksThatShouldBeReportedToSender.ToArray();

                if (UnrecognizedChunksTalkBack.Length > 0)
                {
                    if (_log.IsVerboseEnabled)
                    {
                        _log.Verbose(string.Format("SCTP: Reporting unrecognised chunks to the other peer at {0}.", Scheduler.GetCurrentTime().ToString()));
                    }
                    // Each unrecognized chunk becomes its own Unrecognized Chunk Type cause inside
                    // a single ERROR chunk.
                    UnrecognizedChunkType[] UnrecognizedChunksToCauses = new UnrecognizedChunkType[UnrecognizedChunksTalkBack.Length];
                    for (int Index = 0; Index < UnrecognizedChunksTalkBack.Length; Index++)
                    {//https://tools.ietf.org/html/rfc4960#section-3.3.10.6
                        UnrecognizedChunksToCauses[Index] = new UnrecognizedChunkType(UnrecognizedChunksTalkBack[Index]);
                    }
                    var causeArray = UnrecognizedChunksToCauses;
                    var response = new ErrorChunk(causeArray);
                    lock (_StateLock)
                    {
                        _SendControlChunkQueue.Enqueue(response);
                        _Scheduler.Trigger(_OutgoingQueueScheduledItem);
                    }
                }
            }

            lock (_StateLock)
            {
                // Reassembly runs only when this packet carried DATA in an accepted state and the
                // receive queue is not empty.
                if ((numberOfDataChunksInIncomingSCTPpacket > 0) && (this._ReceiveDataQueue.Count > 0))
                {
                    //Assemble messages!

                    long bottomTSN = this._ReceiveDataQueue.EarliestTSN;
                    // The scan starts at the oldest queued TSN, but never past the TSN right after
                    // the previous cumulative ACK. Example: cumulative 99 and oldest queued 102
                    // give a start of 100.
                    if (DataChunk.CompareTsns(bottomTSN, DataChunk.IncrementTSN(origGreatestCumulativeTsnAck)) == 1)
                    {
                        //RFC3758 PR-SCTP-( B.4 )
                        bottomTSN = DataChunk.IncrementTSN(origGreatestCumulativeTsnAck);
                    }

                    bool inFragmentResequencing = false;
                    bool inMessageResequencing = true;
                    bool discardFragment = false;

                    // When the start TSN is missing, the scan begins out of sequence: only
                    // unordered chunks are considered until the walk ends.
                    DataChunk chunk = this._ReceiveDataQueue.GetChunk(bottomTSN);
                    if (chunk == null)
                    {   
                        //RFC3758 PR-SCTP-( B.3 )
                        inMessageResequencing = false;
                        chunk = this._ReceiveDataQueue.GetNextChunk(bottomTSN);
                    }

                    // Example: cumulative 99; the queue holds 100 (beginning), 101 (ending,
                    // ordered, SSN equal to the stream's NextSsn) and 103 (beginning and ending,
                    // unordered). 100 opens a fragment; 101 closes it and the message is raised at
                    // 101; 102 is missing, so the scan jumps out of sequence to 103, and that
                    // unordered single-chunk message is still raised.
                    while (chunk != null)
                    {
                        // Chunks already delivered are skipped. Ordered chunks are considered only
                        // while the scan is still contiguous from bottomTSN.
                        if (!chunk.Raised &&
                            (inMessageResequencing //RFC3758 PR-SCTP-( B.3 )
                                ||
                             (!inMessageResequencing && chunk.Unordered) //RFC3758 PR-SCTP-( B.3 )
                            )
                        )
                        {
                            Stream inboundStream = this._TCB.InboundStreams.GetStream(chunk.StreamIdentifier);

                            if (inFragmentResequencing)
                            {
                                // A new beginning while a fragment is still open means the earlier
                                // message never finished. Unless that fragment was marked for
                                // discarding, this throws, and the exception leaves
                                // ProcessIncomingSctpPacket.
                                if (chunk.Beginning)
                                {
                                    if (!discardFragment)
                                    {
                                        //RFC3758 PR-SCTP-( B.4 )
                                        throw (new Exception("SCTP: Encountered an unfinished message"));
                                    }
                                }
                                else if (chunk.Ending && !discardFragment)
                                {
                                    //RFC3758 PR-SCTP-( B.4 ) support
                                    if (chunk.Unordered)
                                    {
                                        // An unordered message is delivered at once. An ordered
                                        // message is delivered only when its SSN is the stream's
                                        // next expected value, which then advances; with any other
                                        // SSN it stays unraised in the queue.
                                        this.RaiseReceivedMessage(chunk.Tsn);
                                    }
                                    else if (chunk.StreamSequenceNumber == inboundStream.NextSsn)
                                    {
                                        this.RaiseReceivedMessage(chunk.Tsn);
                                        inboundStream.NextSsn = DataChunk.IncrementSSN(inboundStream.NextSsn);
                                    }

                                    inFragmentResequencing = false;
                                }
                            }
                            else if (chunk.Beginning)
                            {
                                // A beginning chunk clears the discard flag. A single-chunk
                                // message is delivered immediately; otherwise fragment collection
                                // starts.
                                discardFragment = false;
                                if (chunk.Ending)
                                {
                                    //RFC3758 PR-SCTP-( B.4 ) support
                                    if (chunk.Unordered)
                                    {
                                        this.RaiseReceivedMessage(chunk.Tsn);
                                    } 
                                    else if (chunk.StreamSequenceNumber == inboundStream.NextSsn)
                                    {
                                        this.RaiseReceivedMessage(chunk.Tsn);
                                        inboundStream.NextSsn = DataChunk.IncrementSSN(inboundStream.NextSsn);
                                    }
                                }
                                else
                                {
                                    inFragmentResequencing = true;
                                }
                            }
                        }

                        // Does not appear to be a cancellation condition in the IETF spec
                        // https://tools.ietf.org/html/draft-ietf-tsvwg-prsctp-02#section-2.3.1
                        long prevTSN = chunk.Tsn;
                        // Walks TSN by TSN. At a gap, any open fragment is marked for discarding,
                        // the scan turns out of sequence and jumps to the next stored TSN.
                        chunk = this._ReceiveDataQueue.GetChunk(DataChunk.IncrementTSN(prevTSN));
                        if (chunk == null)
                        {
                            //RFC3758 PR-SCTP-( B.3 )
                            discardFragment = true;
                            inMessageResequencing = false;
                            chunk = this._ReceiveDataQueue.GetNextChunk(prevTSN);
                        }

                    }

                    bool deleteForwardChunks = true;
                    // Removes delivered chunks from the front of the queue and stops at the first
                    // undelivered one. Delivered chunks beyond a gap stay until the gap is filled.
                    chunk = this._ReceiveDataQueue.GetChunk(this._ReceiveDataQueue.EarliestTSN);
                    // Does not appear to be a cancellation condition in the IETF spec
                    // https://tools.ietf.org/html/draft-ietf-tsvwg-prsctp-02#section-2.3.1
                    while (deleteForwardChunks && chunk != null)
                    {
                        if (chunk.Raised)
                        {
                            this._ReceiveDataQueue.Remove(chunk.Tsn);
                        }
                        // might have reached a "gap" of unreceived chunks, stop deleting
                        else
                        {
                            deleteForwardChunks = false;
                        }
                        chunk = this._ReceiveDataQueue.GetNextChunk(chunk.Tsn);
                    }
                    // The TCB copies the queue's cumulative ACK, and the next packet's
                    // origGreatestCumulativeTsnAck starts from it.
                    this._TCB.GreatestCumulativeTsnReceived = this._ReceiveDataQueue.CumulativeACK;
                }
            }

            // Schedules the send loop when new SACK state needs applying or received DATA needs
            // acknowledging.
            if (atLeastOneSackStateChanged || numberOfDataChunksInIncomingSCTPpacket > 0)
            {
                bool reschedule = false;
                lock (_StateLock)
                {
                    //count the number of DATA chunks in the received SCTP packet that are NOT duplicates.
                    //when the number of incomming data chunks exceeds "trigger to send a packet", send a SACK back,

                    int newDataPacketCountTrigger = GetNewDataPacketCountTrigger();

                    if (numberOfDataChunksInIncomingSCTPpacket > 0)
                    {
                        // Counts packets, not chunks: a packet with three DATA chunks adds 1.
                        _TCB.SackCounter++;
                        //RFC 2960 6.7
                        if ((numberOfDataChunksAddedToSCTPreceptionQueueundergoingProcessing / numberOfDataChunksInIncomingSCTPpacket) < 0.4f)
                        {
                            _TCB.EarliestAllowedSackSendTime = Scheduler.GetCurrentTime();
                            reschedule = true;
                            if (_log.IsVerboseEnabled)
                            {
                                _log.Verbose("Latest SCTP Packet contained too many retransmitted chunks. Sending SACK immediately.");
                            }
                        }
                    }

                    if (atLeastOneSackStateChanged)
                    {
                        reschedule = true;
                    }

                    // A SACK is due now when a received chunk requested it, or when the fourth
                    // DATA-carrying packet since the last SACK arrives.
                    if (sackImmediately || _TCB.SackCounter >= newDataPacketCountTrigger)
                    {
                        if (_log.IsVerboseEnabled)
                        {
                            if (sackImmediately)
                            {
                                _log.Verbose("One of received DATA chunks contained SACK-Immediately bit set. Will transmit SACK immediately.");
                            }
                            else
                            {
                                _log.Verbose("SACK counter exceeded. Will transmit SACK now.");
                            }
                        }
                        _TCB.EarliestAllowedSackSendTime = Scheduler.GetCurrentTime();
                        reschedule = true;
                    }
                    else if (_TCB.SackCounter < newDataPacketCountTrigger && numberOfDataChunksInIncomingSCTPpacket > 0)
                    {
                        // Otherwise the first unacknowledged packet starts a delayed SACK due 500
                        // after now, and the send loop is added with a 500 delay if it is not
                        // scheduled already. Example: packets at 1000 and 1200 set the deadline to
                        // 1500 once; the second finds it set and not yet passed, and changes
                        // nothing.
                        if (_TCB.EarliestAllowedSackSendTime == ScheduledItem.Unset)
                        {
                            _TCB.EarliestAllowedSackSendTime = 500L + Scheduler.GetCurrentTime();
                            if (!_Scheduler.ItemIsScheduled(_OutgoingQueueScheduledItem))
                            {
                                int schedulingTime = 500;

                                if (_log.IsVerboseEnabled)
                                {
                                    _log.Verbose(string.Format("Starting countdown to sending new data. Scheduling outgoing queue processing in {0}", schedulingTime.ToString()));
                                }

                                _OutgoingQueueScheduledItem.Delay = schedulingTime;
                                _Scheduler.Add(_OutgoingQueueScheduledItem);
                            }
                        }
                        else if (_TCB.EarliestAllowedSackSendTime < Scheduler.GetCurrentTime())
                        {
                            // A delayed SACK whose deadline has already passed gets an immediate
                            // pass.
                            reschedule = true;
                        }
                    }
                    if (reschedule)
                    {
                        _Scheduler.Trigger(_OutgoingQueueScheduledItem);
                    }
                }
            }

            // Returns true for every packet that passed the checks, however its chunks were
            // handled.
            return true;
        }

        private void ProcessError(ErrorChunk chunk)
        {
            // Examines only two causes: an unrecognized FORWARD TSN chunk and an unrecognized
            // Forward-TSN-Supported parameter. Either one sets RemoteIndicatedLackOfPRSupport on
            // the partial reliability parameters; all other causes are ignored.
            foreach (var cause in chunk.ErrorCauses)
            {
                switch (cause.CauseCode)
                {
                    case (ProtocolError.UnrecognizedChunkType):
                        if (((UnrecognizedChunkType)cause).UnrecognizedChunk.Type == ChunkType.ForwardCumulativeTSN)
                        {
                            PartialReliabilitySupportParameters partialReliability = _TCB.PartialReliabilitySupport;
                            if (partialReliability == null)
                            {
                                partialReliability = new PartialReliabilitySupportParameters(true);
                            }
                            partialReliability.RemoteIndicatedLackOfPRSupport = true;
                            _log.Debug("SCTP: Remote party indicates that it does not recognise SCTP Forward Cumulative TSN Chunk. Partial Reliability extension will be disabled for data stream.");
                        }
                        break;
                    case (ProtocolError.UnrecognizedParameters):
                        foreach (var p in ((UnrecognizedParameters)cause).Parameters)
                        {
                            if (p.Type == (ushort)ParameterType.ForwardTsnSupported)
                            {
                                PartialReliabilitySupportParameters partialReliability = _TCB.PartialReliabilitySupport;
                                if (partialReliability == null)
                                {
                                    partialReliability = new PartialReliabilitySupportParameters(true);
                                }
                                partialReliability.RemoteIndicatedLackOfPRSupport = true;
                                _log.Debug("SCTP: Remote party indicates that it does not recognise SCTP Forward-TSN-Supported-Parameter. Partial Reliability extension will be disabled for data stream.");
                            }
                        }
                        break;
                    default:
                        break;
                }
            }
        }

        /// <summary>
        /// Assembles the message.
        /// </summary>
        /// <param name="message">Message.</param>
        /// <param name="tsnArray">Tsn array.</param>
        /// <param name="currentTSN">Current TSN.</param>
        private void AssembleMessage(out byte[] message, out long[] tsnArray, long currentTSN)
        {
            bool finishedReading = false;

            // Walks backwards from the ending TSN, predecessor by predecessor, to a beginning
            // chunk, then joins the user data front to back. Example: ending TSN 101 with
            // beginning 100 collects [101, 100], emits the bytes of 100 then 101, and returns
            // tsnArray 101, 100.
            List<DataChunk> chunks = new List<DataChunk>();//list to build messages backwards
            List<LongHolder> usedtsns = new List<LongHolder>();
            ByteCollection data = new ByteCollection();

            lock (_StateLock)
            {

                while (!finishedReading)
                {
                    // The starting TSN must be present; RaiseReceivedMessage is called only with
                    // TSNs of stored chunks.
                    chunks.Add(this._ReceiveDataQueue.GetChunk(currentTSN));
                    usedtsns.Add(new LongHolder(currentTSN));

                    if (this._ReceiveDataQueue.GetChunk(currentTSN).Beginning)
                    {
                        //got all the fragments
                        finishedReading = true;
                    }
                    else
                    {
                        currentTSN = DataChunk.DecrementTSN(currentTSN);
                        // A missing predecessor ends the walk, logs an error and returns the
                        // fragments collected so far.
                        if (!this._ReceiveDataQueue.ChunkExists(currentTSN))
                        {
                            _log.Error("SCTP: While assembling, did not encounter the beginning of the message in the receiving queue.");
                            finishedReading = true; //passing partial data for now; this is a failsafe for what is a local bug
                        }
                    }
                }
            }//end lock

            // Iterates the list in reverse, so the beginning fragment's bytes come first.
            for (int index = chunks.Count - 1; index > -1; index--)
            {
                data.AddRange(chunks[index].UserData);
            }

            message = data.ToArray();
            tsnArray = new long[usedtsns.Count];
            for (int index = 0; index < tsnArray.Length; index++)
            {
                tsnArray[index] = usedtsns[index].Value;
            }
        }

        private void RaiseReceivedMessage(long tsn)
        {
            // Called from the receive path under _StateLock, so OnMessage handlers run while the
            // lock is held.
            long[] usedTSNs = new long[0];
            byte[] message = new byte[0];
            this.AssembleMessage(out message, out usedTSNs, tsn);

            if (OnMessage != null)
            {
                // The delivered message takes its stream id, payload protocol identifier and
                // unordered flag from the ending chunk.
                OnMessage(new Message(DataBuffer.Wrap(message), this._ReceiveDataQueue.GetChunk(tsn).StreamIdentifier) {
                    PayloadType = this._ReceiveDataQueue.GetChunk(tsn).PayloadProtocolIdentifier,
                    Unordered = this._ReceiveDataQueue.GetChunk(tsn).Unordered
                });
            }

            // Every fragment is marked Raised even when no OnMessage handler is set. The cleanup
            // pass then removes them, and the scan never delivers them twice.
            for (int index = 0; index < usedTSNs.Length; index++)
            {
                this._ReceiveDataQueue.GetChunk(usedTSNs[index]).Raised = true;
            }
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="Sctp.Transport"/> class.
        /// </summary>
        /// <param name="innerTransport">Inner transport.</param>
        /// <param name="requestedOutboundStreams">Requested outbound streams.</param>
        /// <param name="maxIncomingStreams">Max incoming streams.</param>
        public Transport(object lockObject, Scheduler scheduler, BundleTransport innerTransportPrimary, BundleTransport innerTransportAlternative, int requestedOutboundStreams, int maxIncomingStreams, long advertisedReceiverWindow)
            : this(lockObject, scheduler, innerTransportPrimary, innerTransportAlternative, requestedOutboundStreams, maxIncomingStreams, advertisedReceiverWindow, Transport.DefaultPort)
        {
        }

        public Transport(object lockObject, Scheduler scheduler, BundleTransport innerTransportPrimary, BundleTransport innerTransportAlternative, int requestedOutboundStreams, int maxIncomingStreams, long advertisedReceiverWindow, int port)
        {
            // Both queues receive the caller's lock object, so all of this transport's state is
            // guarded by one monitor the caller also controls.
            _StateLock = lockObject;
            _SendDataQueue = new SendDataQueue(_StateLock);
            _ReceiveDataQueue = new ReceiveDataQueue(_StateLock);
            _Scheduler = scheduler;

            // Each instance gets its own generated Id.
            Id = Utility.GenerateId();
            
            //everything starts in a closed, null state
            if (innerTransportPrimary == null)
            {
                // A null primary transport is only logged; construction continues.
                _log.Error("Null inner transport argument.");
            }
            _InnerTransport = innerTransportPrimary;
            _InnerTransportAlternative = innerTransportAlternative;

            // Send loop interval is min(500, 1000) = 500, passed to the ScheduledItem together
            // with an initial 0.
            int schedulingTime = 500;
            int RTO = GetT3TimerExtension();
            if (schedulingTime > RTO)
            {
                schedulingTime = RTO;//don't send too frequently; probably mostly safeguard for erroenously sent heartbeats
            }

            _OutgoingQueueScheduledItem =
                new ScheduledItem(ProcessOutgoingQueueLoop, 0, schedulingTime, ScheduledItem.Unset, ScheduledItem.Unset);

            // Stream counts are checked after the fields are assigned; a count below 1 throws and
            // construction fails.
            if (maxIncomingStreams < 1)
            {
                throw new Exception("SCTP: Maximum supported number of inbound channels must be at least 1");
            }
            if (requestedOutboundStreams < 1)
            {
                throw new Exception("SCTP: Desirable number of outbound channels must be at least 1");
            }

            // MaximumStaticCongestionWindow of 500 is the limit that every Cwnd check in the send
            // path compares with.
            this._TCB = new TransmissionControlBlock(requestedOutboundStreams, maxIncomingStreams, advertisedReceiverWindow) {
                MaximumStaticCongestionWindow = 500L
            };

            this.Port = port;
            this._SendControlChunkQueue = new SendControlChunkQueue();

            // Partial reliability starts disabled locally. Setting
            // LocalSupportsPartialReliabilityExtension before a handshake changes what INIT and
            // INIT ACK negotiation accept.
            this._TCB.PartialReliabilitySupport = new PartialReliabilitySupportParameters(false);
        }

        /// <summary>
        /// Function to handle COOKIE_ECHO. Deals with an incoming COOKIE_ECHO chunk, and based on the SCTP Manager state returns either a string containing the new connection
        /// parameters (list of lists; embedded lists with stream numbers and IDs), or null string if COOKIE_ECHO was not valid. 
        /// Any COOKIE_ECHO must set up the protocol stage and transition into a new state.
        /// </summary>
        /// <param name="incomingCOOKIEECHOChunk">Cookie echo chunk.</param>
        /// <param name="header">SCTP header.</param>
        private bool RespondWithCOOKIE_ACK(CookieEchoChunk incomingCOOKIEECHOChunk, CommonHeader header)
        {
            // Called from the receive path with _StateLock held. Returns true when a COOKIE ACK
            // was queued; false makes the caller stop processing the packet.
            int cookieBytesParsed = 0;
            if (_TCB.SecretKeyForCookie == null)
            {
                _log.Error("SCTP: missing secret key to extract cookie.");
                return false;
            }
            // The cookie is parsed with the TCB's secret key; a null result counts as rejection.
            StateCookie cookie = StateCookie.ParseBytes(incomingCOOKIEECHOChunk.CookieBytes, out cookieBytesParsed, _TCB.SecretKeyForCookie);
            if (cookie == null)
            {
                _log.Error("SCTP: Could not extract cookie.");
                return false;
            }
            // A temporary TCB built from the cookie supplies the tags and parameters to compare
            // and import.
            TransmissionControlBlock newTCB = new TransmissionControlBlock(cookie);

            if (this._InnerState == TcbState.ClosedNeverOpened)
            {
                // In a fresh association the packet's header tag must equal the local tag stored
                // in the cookie when INIT was answered.
                if ((header.VerificationTag == newTCB.MyVerificationTag))
                {
                    // The cookie is accepted while its timestamp + 12000 is not earlier than now,
                    // so a timestamp of 1000 stays valid up to now 13000.
                    if ((cookie.Timestamp + 12000L) >= Scheduler.GetCurrentTime())
                    {
                        //successfull handshake (initiation) =the only place where state transitions from CLOSED state
                        if (_log.IsVerboseEnabled)
                        {
                            _log.Verbose(string.Format("SCTP: Received a valid COOKIE_ECHO at {0}.", Scheduler.GetCurrentTime().ToString()));
                        }
                        else
                        {
                            _log.Debug("SCTP: Received a valid COOKIE_ECHO.");
                        }

                        // Imports the cookie's parameters, then moves to Established; the setter
                        // fires OnStateChange.
                        this._TCB.ImportTcbParameters(newTCB);
                        this._InnerState = TcbState.Established;

                        if (_log.IsVerboseEnabled)
                        {
                            _log.Verbose(string.Format("SCTP: Sending COOKIE_ACK at {0}.", Scheduler.GetCurrentTime().ToString()));
                        }
                        else
                        {
                            _log.Debug("SCTP: Sending COOKIE_ACK.");
                        }
                        CookieAckChunk cookieAck = new CookieAckChunk();
                        _SendControlChunkQueue.Enqueue(cookieAck);

                        this._Scheduler.Trigger(this._OutgoingQueueScheduledItem);
                        return true;
                    }
                    else //staleness describes validity of a cookie: a parameter internal to the packet; can cookie arrive after the connection is closed?
                    {
                        // The stale-cookie error carries the signed difference: timestamp 1000 at
                        // now 14000 gives 1000 + 12000 - 14000 = -1000.
                        StaleCookieError staleCookie = new StaleCookieError((cookie.Timestamp +
                            12000L - Scheduler.GetCurrentTime()));
                        ErrorChunk response = new ErrorChunk(new ErrorCause[] { staleCookie });

                        _SendControlChunkQueue.Enqueue(response);

                        _log.Debug("SCTP: Stale cookie at initiation stage.");

                        this._Scheduler.Trigger(this._OutgoingQueueScheduledItem);
                        return false;
                    }
                }
                else
                {
                    return false;
                }
            }
            else if ((this._InnerState == TcbState.CookieEchoed || this._InnerState == TcbState.Established)) //note: cookie echoed state != validated cookie (dup cookie can occur)
            {
                // In CookieEchoed or Established the same freshness rule applies, and the cookie's
                // local tag must match ours.
                if ((cookie.Timestamp + 12000L) >= Scheduler.GetCurrentTime())
                {
                    bool verificationTagsEqual = false;
                    verificationTagsEqual = (_TCB.MyVerificationTag == newTCB.MyVerificationTag);

                    if (verificationTagsEqual)
                    {
                        // Both sides started at once: the peer's cookie completes the association
                        // here, without waiting for our COOKIE ACK.
                        if (this._InnerState == TcbState.CookieEchoed)
                        {
                            //successfull handshake (initiation) =the only place where state transitions from CLOSED state
                            if (_log.IsVerboseEnabled)
                            {
                                _log.Verbose(string.Format("SCTP: Received a valid COOKIE_ECHO in Cookie Echoed state at {0}.", Scheduler.GetCurrentTime().ToString()));
                            }
                            else
                            {
                                _log.Debug("SCTP: Received a valid COOKIE_ECHO in Cookie Echoed state.");
                            }

                            this._TCB.ImportTcbParameters(newTCB);
                            this._InnerState = TcbState.Established;
                        }
                        else
                        {
                            //COOKIE ACK got lost, need to force its re-sendage. Dup cookie received
                            //Update peer verification tag for association because the sender of this message might have restarted.
                            //Important bit in RFC4960 ("they MUST remove all the knowledge that it has about the peer endpoint"),
                            //or "Peer's Verification tag changes between the two SCTP packets" (in RFC2960), whichever: verification tag was regnerated.
                            if (this._TCB.PeerVerificationTag != newTCB.PeerVerificationTag)
                            {
                                // Takes the peer's new tag, so later outgoing packets carry it.
                                this._TCB.PeerVerificationTag = newTCB.PeerVerificationTag;
                                _log.Debug("SCTP: Updating peer verification tag from incoming Cookie.");
                            }
                            if (_log.IsVerboseEnabled)
                            {
                                _log.Verbose(string.Format("SCTP: Received a valid duplicate COOKIE_ECHO. Re-sending COOKIE_ACK at {0}.", Scheduler.GetCurrentTime().ToString()));
                            }
                            else
                            {
                                _log.Debug("SCTP: Received a valid duplicate COOKIE_ECHO. Re-sending COOKIE_ACK.");
                            }
                        }

                        if (_log.IsVerboseEnabled)
                        {
                            _log.Verbose(string.Format("SCTP: sending COOKIE_ACK at {0}.", Scheduler.GetCurrentTime().ToString()));
                        }
                        else
                        {
                            _log.Debug("SCTP: sending COOKIE_ACK.");
                        }
                        // Both paths queue a COOKIE ACK; BuildSctpPacket sets CookieAckSent when
                        // it goes out.
                        CookieAckChunk cookieAck = new CookieAckChunk();
                        _SendControlChunkQueue.Enqueue(cookieAck);

                        this._Scheduler.Trigger(this._OutgoingQueueScheduledItem);
                        return true;
                    }
                    return false;//verification tags don't equal
                }
                else
                {
                    return false;//staleness exceeded (mostly on closed connection)
                }
            }
            else
            {
                //this could legitimately happen because of the reliability mechanism in the spec.
                //Suppose in the prior state (our cookieEchoed), sending a COOKIE ECHO from the other party occurs, but is delayed. An acknowledgement is sent,
                //data starts flowing (message transmitted), but the COOKIE_ACK isn't received before E message is transmitted. This will result in that message being
                //resent (because of COOKIE_ACK reliability mechanisms over a less reliable transport) after, which the situation described above is possible.
                return false;//discarding COOKIE ECHO

            }
        }

        /// <summary>
        /// Deals with an incoming COOKIE WAIT chunk, and based on the SCTP Manager state returns a string containing the new connection parameters (list
        ///	of lists; embedded lists with stream numbers and IDs), or null string if COOKIE was not valid. Regenerates COOKIE ECHO is being sure that the 
        /// incoming INIT ACK chunk is valid. Any INIT ACK must set up the protocol stage and transition into COOKIE ECHOED state
        /// </summary>
        /// <param name="incomingINITACKChunk">Incoming INIT ACK chunk.</param>
        private void RespondWithCOOKIE_ECHO(InitAckChunk incomingINITACKChunk)
        {

            // Called from the receive path in CookieWait. Every failure below goes through
            // CloseOnFailure and leaves the association Failed.
            byte[] cookieBytes = incomingINITACKChunk.StateCookieChunk.StateCookieBytes;
            if (cookieBytes == null)
            {
                string toLog = "SCTP: init ack does not contain properly reflected cookie.";
                _log.Error(toLog);
                Exception ex = new Exception(toLog);
                CloseOnFailure(ex);
                return;
            }
            // Echoes the peer's cookie back as opaque bytes.
            CookieEchoChunk COOKIEECHO = new CookieEchoChunk(cookieBytes);

            ResendArgs resendArgs = new ResendArgs(TcbState.CookieEchoed) {
                Type = ChunkType.CookieEcho
            };
            // Resend item for the COOKIE ECHO, built with 200, 200 and 10000 and with
            // InitializationFailure as its timeout callback. It is not scheduled here;
            // BuildSctpPacket schedules it once the packet bytes exist. It takes the INIT item's
            // place in _InitiationControlChunkScheduledItem, and the INIT item stops resending
            // because the state leaves CookieWait.
            var resendScheduledItem = new ScheduledItem(ResendPacket, 200, 200, 10000, ScheduledItem.Unset)
            {
                State = resendArgs,
                TimeoutCallback = InitializationFailure
            };
            this._InitiationControlChunkScheduledItem = resendScheduledItem;
            COOKIEECHO.ResendScheduledItem = resendScheduledItem; 

            //received peer verification tag

            if (incomingINITACKChunk.InitiateTag == 0)
            {
                var s2 = "SCTP: initiate tag is 0. Aborting association establishment.";
                _log.Error(s2);
                var ex = new Exception(s2);
                this.CloseOnFailure(ex);
                return;
            }
            else
            {
                // The peer's initiate tag becomes the verification tag on every later outgoing
                // packet.
                this._TCB.PeerVerificationTag = incomingINITACKChunk.InitiateTag;
            }

            //Set the Advertised receiver window credit ( a_rwnd) variable to the value of a_rwnd in the INIT ACK chunk.
            this._TCB.PeerReceiverWindowCredit = incomingINITACKChunk.AdvertisedReceiverWindowCredit;

            //make appropriate adjustments to the number of our outbound streams
            int highestPossibleNumberofOutboundStreams = incomingINITACKChunk.NumberOfInboundStreams;
            // Outbound streams can shrink to the peer's inbound count but never grow. Example: we
            // asked for 10 and the peer accepts 4, so SendData rejects stream ids 4 to 9 from now
            // on.
            if (highestPossibleNumberofOutboundStreams < this._TCB.OutboundStreams.Count)
            {
                this._TCB.OutboundStreams = new Streams(highestPossibleNumberofOutboundStreams);
            }

            // Zero outbound streams fails the association.
            if (this._TCB.OutboundStreams.Count == 0)
            {//probably won't happen with S=65000 that parameter must be exchanged as unsigned-16, but may happen with
                //small sizes (S must be < unsigned-16)
                var s3 = "SCTP: The number of outbound streams must be a positive value.";
                _log.Error(s3);
                var ex = new Exception(s3);
                this.CloseOnFailure(ex);
                return;
            }

            // Partial reliability is used only if both sides support it and the peer did not
            // report the Forward-TSN-Supported parameter as unrecognized.
            bool PRSupported = false;

            if (incomingINITACKChunk.AuthenticatedChunksParameters != null && incomingINITACKChunk.AuthenticatedChunksParameters.AuthenticatedChunksSupportedByThisEndpoint)
            {
                _log.Debug("Remote party supports optional SCTP authenticated chunks feature, which is not yet supported by this party. Authenticated chunks feature will be disabled in this association");
            }

            if (incomingINITACKChunk.PartialReliabilityParameters != null && incomingINITACKChunk.PartialReliabilityParameters.PartialReliabilitySupportedByThisEndpoint)
            {
                if (LocalSupportsPartialReliabilityExtension)
                {
                    _log.Debug("SCTP partial reliability has been negotiated for data stream.");
                    PRSupported = true;
                }
                else
                {
                    _log.Debug("Remote party supports optional SCTP partial reliability feature, support for which is currently disabled for the local party. Partial reliability extension support is currently in beta and maybe enabled via DataStream.SupportsSctpPartialReliabilityExtension. Partial reliability feature will be disabled in this association");
                }
            }

            if (incomingINITACKChunk.DynamicAddressReconfigurationParameters != null && incomingINITACKChunk.DynamicAddressReconfigurationParameters.DynamicAddressReconfigurationSupportedByThisEndpoint)
            {
                _log.Debug("Remote party supports optional SCTP address reconfiguration feature, which is not yet supported by this party. Address reconfiguration feature will be disabled in this association");
            }

            if (incomingINITACKChunk.UnrecognizedParameter != null)
            {
                foreach (TlvParameter p in incomingINITACKChunk.UnrecognizedParameter.UnrecognizedParameters)
                {
                    if (p.Type == (ushort)ParameterType.ForwardTsnSupported)
                    {
                        PartialReliabilitySupportParameters partialReliability = _TCB.PartialReliabilitySupport;
                        if(partialReliability == null)
                        {
                            partialReliability = new PartialReliabilitySupportParameters(true);
                        }
                        partialReliability.RemoteIndicatedLackOfPRSupport = true;
                        _log.Debug("SCTP: Remote party indicates that it does not recognise SCTP Forward-TSN-Supported-Parameter. Partial Reliability extension will be disabled for data stream.");
                        PRSupported = false;
                    }
                }
            }

            // Receive tracking starts just below the peer's initial TSN, so the first DATA chunk
            // at that TSN is above the cumulative ACK. Example: initial TSN 500 gives 499 for both
            // the greatest received and the cumulative value.
            this._TCB.GreatestReceivedTsn = DataChunk.DecrementTSN(incomingINITACKChunk.InitialTsn);
            this._TCB.GreatestCumulativeTsnReceived = this._TCB.GreatestReceivedTsn;
            this._ReceiveDataQueue.InitialTSN = incomingINITACKChunk.InitialTsn;

            //transition to new state
            this._TCB.State = TcbState.CookieEchoed;
            // The state above is written directly on the TCB rather than through _InnerState, so
            // no OnStateChange event or state log fires for CookieEchoed; State still reports
            // Connecting.
            if (PRSupported)
            { //RFC3758 - PR-SCTP-1
                this._TCB.PartialReliabilitySupport.PartialReliabilityUsedInThisAssociation = true;
            }
            else
            {
                this._TCB.PartialReliabilitySupport.PartialReliabilityUsedInThisAssociation = false;
            }


            if (_log.IsVerboseEnabled)
            {
                _log.Verbose(string.Format("SCTP: sending COOKIE_ECHO at {0} and moving into the COOKIE_ECHOED state.", Scheduler.GetCurrentTime().ToString()));
            }
            else
            {
                _log.Debug("SCTP: sending COOKIE_ECHO and moving into the COOKIE_ECHOED state.");
            }

            // Queued behind any control chunks already waiting.
            this._SendControlChunkQueue.Enqueue(COOKIEECHO);

            GenericChunkParameter[] unrecognizedParams = incomingINITACKChunk.UnrecognizedParametersThatNeedToBeReportedBackToSender;
            if (unrecognizedParams != null && unrecognizedParams.Length > 0)
            {
                TlvParameter[] tlvParameters = unrecognizedParams;
                var unrecognizedParamsCause = new UnrecognizedParameters(tlvParameters);
                var unrecognizedParamsResponse = new ErrorChunk(new ErrorCause[] { unrecognizedParamsCause });
                // Held for bundling instead of being queued; BuildSctpPacket or the COOKIE ACK
                // handler sends it.
                _ErrorToCombineWithCookieEcho = unrecognizedParamsResponse;
            }

            // Runs the send loop so the COOKIE ECHO goes out and its resend timer starts.
            this._Scheduler.Trigger(this._OutgoingQueueScheduledItem);
        }


        /// <summary>
        /// Deals with an incoming INIT chunk, and based on the SCTP Manager state returns either a string containing the INIT ACK chunk serialized and encoded, 
        /// or null string if initialization chunk was invalid resulting in association failure ABORT.
        /// </summary>
        /// <param name="incomingINITChunk">Incoming initiation.</param>
        private void RespondWithINIT_ACK(InitChunk incomingINITChunk)
        {
            // Called with _StateLock held. A new association gets a random tag in
            // 1..UInt32.MaxValue, with zero excluded by Math.Max. During a handshake the existing
            // tag is reused, so a repeated INIT gets a consistent INIT ACK.
            long myVerificationTag = 0;
            if (this._InnerState == TcbState.ClosedNeverOpened)
            {
                myVerificationTag = Math.Max(1, (long)(UInt32.MaxValue * LockedRandomizer.NextDouble()));
            }
            else
            {
                myVerificationTag = _TCB.MyVerificationTag;
            }
            long peerVerificationTag = incomingINITChunk.InitiateTag;

            if (_log.IsVerboseEnabled)
            {
                _log.Verbose(string.Format("Local inititate/verification tag is set to {0}; remote initiate/verification tag is set to {1}.", myVerificationTag.ToString(), peerVerificationTag.ToString()));
            }

            long advertisedReceiverWindow = incomingINITChunk.AdvertisedReceiverWindowCredit;
            int highestPossibleNumberofOutboundStreams = incomingINITChunk.NumberOfInboundStreams;
            // Offers the smaller of our outbound count and the peer's inbound limit: ours 10 and
            // the peer's 4 gives 4.
            int outboundChannels = this._TCB.OutboundStreams.Count;
            if (highestPossibleNumberofOutboundStreams < outboundChannels)
            {
                outboundChannels = highestPossibleNumberofOutboundStreams;
            }

            // Zero streams fails the association.
            if (outboundChannels == 0)
            {//S*must* be negotiated to be > 0

                var s = "SCTP: The number of outbound channels must be a positive value.";
                _log.Error(s);
                this.CloseOnFailure(new Exception("SCTP: The number of outbound channels must be a positive value."));
                return;
            }

            long TSN = incomingINITChunk.InitialTsn;

            bool PRSupported = false;

            if (incomingINITChunk.AuthenticatedChunksParameters != null && incomingINITChunk.AuthenticatedChunksParameters.AuthenticatedChunksSupportedByThisEndpoint)
            {
                _log.Debug("Remote party supports optional SCTP authenticated chunks feature, which is not yet supported by this party. Authenticated chunks feature will be disabled in this association");
            }

            if (incomingINITChunk.PartialReliabilityParameters != null && incomingINITChunk.PartialReliabilityParameters.PartialReliabilitySupportedByThisEndpoint)
            {
                if (LocalSupportsPartialReliabilityExtension)
                {
                    _log.Debug("SCTP partial reliability has been negotiated for data stream.");
                    PRSupported = true;
                }
                else
                {
                    _log.Debug("Remote party supports optional SCTP partial reliability feature, support for which is currently disabled for the local party. Partial reliability extension support is currently in beta and maybe enabled via DataStream.SupportsSctpPartialReliabilityExtension. Partial reliability feature will be disabled in this association");
                }
            }

            if (incomingINITChunk.DynamicAddressReconfigurationParameters != null && incomingINITChunk.DynamicAddressReconfigurationParameters.DynamicAddressReconfigurationSupportedByThisEndpoint)
            {
                _log.Debug("Remote party supports optional SCTP address reconfiguration feature, which is not yet supported by this party. Address reconfiguration feature will be disabled in this association");
            }

            UnrecognizedParameterChunkParameter unrecognizedParameter = null;
            if (incomingINITChunk.UnrecognizedParametersThatNeedToBeReportedBackToSender != null && incomingINITChunk.UnrecognizedParametersThatNeedToBeReportedBackToSender.Length > 0)
            {
                TlvParameter[] tlvParameters = incomingINITChunk.UnrecognizedParametersThatNeedToBeReportedBackToSender;
                unrecognizedParameter = new UnrecognizedParameterChunkParameter(tlvParameters);
            }

            // Nothing is stored locally. The tags, peer window, peer initial TSN minus one, stream
            // count and secret key go into a TCB that is serialized into the cookie, and
            // RespondWithCOOKIE_ACK restores them from it when the COOKIE ECHO arrives.
            TransmissionControlBlock outgoingChunkParameters = new TransmissionControlBlock(myVerificationTag, peerVerificationTag, advertisedReceiverWindow,
                DataChunk.DecrementTSN(TSN), outboundChannels, _TCB.SecretKeyForCookie);
            if (PRSupported) //RFC3758 PR-SCTP-1
            {
                // When partial reliability is negotiated, the cookie records it as in use for this
                // association.
                outgoingChunkParameters.PartialReliabilitySupport = new PartialReliabilitySupportParameters(true) {
                    PartialReliabilityUsedInThisAssociation = true
                };
            }
            StateCookie cookie = outgoingChunkParameters.GetNewCookie();
            if (cookie == null)
            {
                var s = "SCTP: could not prepare cookie. Shutting down.";
                _log.Error(s);
                this.CloseOnFailure(new Exception(s));
                return;
            }
            StateCookieChunkParameter cookieParam = new StateCookieChunkParameter(cookie);

            InitAckChunk INITACK = new InitAckChunk(myVerificationTag, advertisedReceiverWindow, outboundChannels, this._TCB.InboundStreams.Count,
                myVerificationTag, cookieParam, null/*local host; not yet supported*/, unrecognizedParameter);
            // The INIT ACK advertises our local partial reliability parameters, whether or not it
            // was negotiated.
            INITACK.PartialReliabilityParameters = this._TCB.PartialReliabilitySupport;

            // No resend item is attached, so one INIT ACK is sent per INIT received.
            _SendControlChunkQueue.Enqueue(INITACK);

            // Label used only for logging; the state stays as it was.
            string logString = "CLOSED";

            if (this._InnerState == TcbState.CookieWait)
            {
                logString = "COOKIE_WAIT";
            }
            else if (this._InnerState == TcbState.CookieEchoed)
            {
                logString = "COOKIE_ECHOED";
            }
            if (_log.IsVerboseEnabled)
            {
                _log.Verbose(string.Format("SCTP: Responding with INIT_ACK at {0}. Remaining in {1} state.", Scheduler.GetCurrentTime().ToString(), logString));
            }
            else
            {
                _log.Debug(string.Format("SCTP: Responding with INIT_ACK. Remaining in {0} state.", logString));
            }

            this._Scheduler.Trigger(this._OutgoingQueueScheduledItem);
        }

        private void Initiate()
        {
            // Runs only from Closed, Failed or never opened; in any other state Start's call does
            // nothing here.
            if (this._InnerState == TcbState.Closed || this._InnerState == TcbState.Failed || 
                this._InnerState == TcbState.ClosedNeverOpened)
            {
                // Random tag in 1..UInt32.MaxValue; the same value also becomes the first TSN to
                // send.
                _TCB.MyVerificationTag = Math.Max(1, (long)(UInt32.MaxValue * LockedRandomizer.NextDouble()));
                _TCB.NextTsnToSend = _TCB.MyVerificationTag;

                InitChunk INIT = new InitChunk(_TCB.MyVerificationTag, _TCB.AdvertisedReceiverWindowCredit, _TCB.OutboundStreams.Count,
                                               _TCB.InboundStreams.Count, _TCB.NextTsnToSend, _TCB.PartialReliabilitySupport,
                                               _TCB.AuthenticatedChunksSupport, _TCB.DynamicAddressReconfigurationSupport,
                                               null /*Cookie - only for initiation rejection*/, null /*Hostname not supported*/);

                // Moves to CookieWait through the setter, which fires OnStateChange and makes
                // State report Connecting.
                this._InnerState = TcbState.CookieWait;

                ResendArgs resendArgs = new ResendArgs(TcbState.CookieWait) {
                    Type = ChunkType.Initiation
                };

                // Same resend pattern as for COOKIE ECHO: tied to CookieWait and scheduled by
                // BuildSctpPacket once the INIT packet is built.
                var resendScheduledItem = new ScheduledItem(ResendPacket, 200, 200, 10000, ScheduledItem.Unset)
                {
                    State = resendArgs,
                    TimeoutCallback = InitializationFailure
                };
                this._InitiationControlChunkScheduledItem = resendScheduledItem;
                INIT.ResendScheduledItem = resendScheduledItem;

                _SendControlChunkQueue.Enqueue(INIT);

                if (_log.IsVerboseEnabled)
                {
                    _log.Verbose(string.Format("SCTP: sending INIT at {0} and moving into the COOKIE_WAIT state. My verification tag = Next TSN to send: {1}.", Scheduler.GetCurrentTime().ToString(), _TCB.NextTsnToSend.ToString()));
                }
                else
                {
                    _log.Debug("SCTP: sending INIT and moving into the COOKIE_WAIT state.");
                }
                //Sending datagrams to the other party containing actual data that we want to send on the next scheduler loop will cause themto be lost
                this._Scheduler.Trigger(this._OutgoingQueueScheduledItem);
            }
        }
        #endregion
        private void InitializationFailure(ScheduledItem item)
        {
            lock (_StateLock)
            {
                // Timeout callback of the INIT and COOKIE ECHO resend items. It fails the
                // association only if the state still equals the one recorded when the item was
                // made; an INIT timeout after the move to CookieEchoed is ignored.
                ResendArgs resendArgs = (ResendArgs)item.State;
                TcbState initializationState = resendArgs.State;
                if (initializationState == this._InnerState)
                {
                    string unexpectedInitializationCompletion = "";
                    if (_log.IsVerboseEnabled)
                    {
                        unexpectedInitializationCompletion = string.Format("SCTP has not received valid response to a control chunk of type {0} within expected time period at {1}.", resendArgs.Type.ToString(), Scheduler.GetCurrentTime().ToString());
                    }
                    else
                    {
                        unexpectedInitializationCompletion = string.Format("SCTP has not received valid response to a control chunk of type {0} within expected time period.", resendArgs.Type.ToString());
                    }
                    // Logged at verbose level in both branches; the same text becomes the Error
                    // cause through CloseOnFailure.
                    _log.Verbose(unexpectedInitializationCompletion);

                    this.CloseOnFailure(new Exception(unexpectedInitializationCompletion));
                }
            }
        }

        private void ResendPacket(ScheduledItem item)
        {
            lock(_StateLock)
            {
                // Each firing resends the stored packet bytes while the state still matches. Once
                // the handshake moves on, the item removes itself from the scheduler.
                ResendArgs resendArgs = (ResendArgs)item.State;
                TcbState initializationState = resendArgs.State;
                DataBuffer packetToResend = resendArgs.PacketBytes;
                if (initializationState == this._InnerState)
                {
                    if (_log.IsVerboseEnabled)
                    {
                        _log.Verbose(string.Format("SCTP is retransmitting a control chunk {0} at {1}.", resendArgs.Type.ToString(), Scheduler.GetCurrentTime().ToString()));
                    }
                    Dispatch(packetToResend);
                }
                else
                {
                    _Scheduler.Remove(item);
                }
            }
        }
    }
}
