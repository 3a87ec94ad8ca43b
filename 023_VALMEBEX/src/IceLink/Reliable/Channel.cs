/*
 * Carries one data channel over a stream of an SCTP transport. It runs the channel through New,
 * Opening, Open, Closing, Closed and Failed, and performs the DCEP handshake by sending an open
 * request or answering one with an ack. Strings and bytes are framed with a payload protocol id;
 * sends made while the channel is New are queued in _OutgoingBuffer and flushed once the open
 * request or ack has gone out. Incoming SCTP messages arrive at ReceiveSctpMessage, which either
 * feeds the handshake or decodes data and raises the receive events. Every state change goes
 * through the State setter, which raises OnStateChange while holding the lock object shared with
 * the owner.
 */
using System;
using System.Collections.Generic;
using System.Text;
using VALMEBEX.IceLink.Sctp;

namespace VALMEBEX.IceLink.Reliable
{
    /// <summary>
    /// Represents a channel over which reliable data can be sent.
    /// </summary>
    internal class Channel
    {
        #region Fields

        /// <summary>
        /// Marker value InnerTransportStreamId holds until the owner assigns a real stream id.
        /// </summary>
        public static int Unset = -1;
        /// <summary>
        /// Supplied by the creator rather than made here, so the channel and its owning transport
        /// serialize on the same monitor. Because C# monitors are reentrant, OnStateChange handlers
        /// raised under this lock can lock it again on the same thread.
        /// </summary>
        private object _Lock;

        /// <summary>
        /// Gets the inner sctp stream to which messages sent on this channel are sent.
        /// </summary>
        public int InnerTransportStreamId { get; internal set; }
        /// <summary>
        /// Starts New, the only state from which Open or RespondToOpenRequest will proceed.
        /// </summary>
        ChannelState _State = ChannelState.New;

        /// <summary>
        /// The underlying sctp transport object
        /// </summary>
        public Sctp.Transport InnerTransport { get; set; }
        /// <summary>
        /// Sent counters change in SendBytes and SendString once Dispatch returns null, which
        /// includes messages only queued while New. An empty payload counts as its one placeholder
        /// byte.
        /// </summary>
        AtomicLong _BytesSent = new AtomicLong();
        AtomicLong _MessagesSent = new AtomicLong();

        /// <summary>
        /// Received counters change in ReceiveSctpMessage for data messages only. Empty string and
        /// empty binary messages each add one byte, matching the one-byte placeholder the sender
        /// puts on the wire.
        /// </summary>
        AtomicLong _BytesReceived = new AtomicLong();
        AtomicLong _MessagesReceived = new AtomicLong();

        /// <summary>
        /// An error if one has occured on this channel.
        /// </summary>
        public Error Error { get; private set; }
        /// <summary>
        /// Messages sent while New wait here in call order. Open and RespondToOpenRequest stamp
        /// each with the current stream id, send it, then clear the list.
        /// </summary>
        List<Sctp.Message> _OutgoingBuffer = new List<Sctp.Message>();

        /// <summary>
        /// The channel starts with no stream id and no inner transport. The owner must set
        /// InnerTransport before Open or an incoming open request can send anything.
        /// </summary>
        public Channel(string label, bool ordered, string subprotocol, object lockObj)
        {
            Label = label;
            Ordered = ordered;
            SubProtocol = subprotocol;
            InnerTransportStreamId = Unset;
            _Lock = lockObj;
        }

        /// <summary>
        /// Gets the method of transfer used over this data channel.
        /// </summary>
        internal ChannelType Type
        {
            get
            {
                // Only the two fully reliable types are derived here, so an open request built by
                // Open never asks for partial reliability.
                if (Ordered) return ChannelType.Reliable;
                else return ChannelType.ReliableUnordered;
            }
        }

        /// <summary>
        /// Gets whether this data channel provides ordered or unordered delivery.
        /// </summary>
        public bool Ordered { get; internal set; }

        /// <summary>
        /// Gets the label associated with this data channel.
        /// </summary>
        public string Label { get; private set; }

        /// <summary>
        /// Gets the subprotocol associated with this channel.
        /// </summary>
        public string SubProtocol { get; internal set; }

        public ChannelState State
        {
            get
            {
                return _State;
            }
            private set
            {
                // Comparing and raising under the shared lock keeps listeners from seeing
                // transitions interleaved. Assigning the state the channel already has raises
                // nothing.
                lock (_Lock)
                {
                    if (value != this.State)
                    {
                        _State = value;
                        RaiseStateChange();
                    }
                }
            }
        }
        /// <summary>
        /// Fires when State changes.
        /// </summary>
        public event Action1<Channel> OnStateChange;
        void RaiseStateChange()
        {
            // Copying the delegate to a local before the null check means a handler removed on
            // another thread cannot leave a null to invoke. The other Raise methods use the same
            // pattern.
            Action1<Channel> onStateChange = OnStateChange;
            if (onStateChange != null) onStateChange(this);
        }

        /// <summary>
        /// Fires when Error changes.
        /// </summary>
        public event Action1<Exception> OnError;
        void RaiseError(Exception exception)
        {
            Action1<Exception> onError = OnError;
            if (onError != null) onError(exception);
        }

        /// <summary>
        /// Fires when ReceiveBinary is called.
        /// </summary>
        public event Action1<DataBuffer> OnReceiveBinary;
        void RaiseReceiveBinary(DataBuffer buffer)
        {
            Action1<DataBuffer> onReceiveBinary = OnReceiveBinary;
            if (onReceiveBinary != null) onReceiveBinary(buffer);
        }

        /// <summary>
        /// Fires when ReceiveString is called.
        /// </summary>
        public event Action1<string> OnReceiveString;
        void RaiseReceiveString(string msg)
        {
            Action1<string> onReceiveString = OnReceiveString;
            if (onReceiveString != null) onReceiveString(msg);
        }

        /// <summary>
        /// Opens the data channel.
        /// </summary>
        public void Open()
        {
            Log.Debug(String.Format("Reliable Data: requesting to open channel {0}.", InnerTransportStreamId.ToString()));
            lock (_Lock)
            {
                // Open is one-shot from New; later calls only log and return, so a Closed or
                // Failed channel cannot be reopened through this object.
                if (State != ChannelState.New)
                {
                    Log.Error("Reliable Data: Attempting to open a channel that is not new.");
                    return;
                }
                // Opening is set under the lock before the request is sent. A concurrent Dispatch
                // waits for the lock and then sees Opening or Failed, so it never adds to the
                // buffer being flushed here.
                State = ChannelState.Opening;

                // Reading InnerTransport into a local keeps the null and IsClosed checks and all
                // the sends on the same object, even if the property is reassigned meanwhile.
                Sctp.Transport sctpTransport = InnerTransport;
                // The request carries this channel's label, subprotocol and Ordered-derived type
                // so the peer can create or match its side.
                var channelOpenRequest = new Rtc.DcepDataChannelOpen(this.Type, this.Label, this.SubProtocol);
                if (sctpTransport != null && !sctpTransport.IsClosed)
                {
                    // send open message on inner transport
                    var openMsg = new Sctp.Message(DataBuffer.Wrap(channelOpenRequest.GetBytes()), InnerTransportStreamId)
                    {
                        // Control messages go ordered and tagged with the DCEP payload id, which
                        // is how ReceiveSctpMessage on the peer routes them to the handshake
                        // branch.
                        Unordered = false,
                        PayloadType = GetLongFromSctpPPI(SctpPayloadProtocolIdentifier.WebRtcDcep)
                    };
                    try
                    {
                        // A failed open message fails the channel before any buffered message is
                        // flushed, so the buffered messages stay queued.
                        Error result = sctpTransport.SendData(openMsg);
                        if (result != null)
                        {
                            Error = result;
                            State = ChannelState.Failed;
                            return;
                        }
                        // send queued packages now that channel is ready
                        foreach (var sctpMsg in _OutgoingBuffer)
                        {
                            // Queued messages were built before the stream id may have been known,
                            // so each is stamped with the current id just before sending.
                            sctpMsg.StreamId = InnerTransportStreamId;
                            result = sctpTransport.SendData(sctpMsg);
                        }
                        // After the loop, result holds the outcome of the last buffered send, or
                        // the open message's null if the buffer was empty; the list is cleared
                        // either way. The channel stays Opening until ProcessChannelOpenAck sees
                        // the peer's ack.
                        _OutgoingBuffer.Clear();
                        if (result != null)
                        {
                            Error = result;
                            State = ChannelState.Failed;
                        }
                    }
                    catch (Exception ex)
                    {
                        // Exceptions from the transport are wrapped as open errors; on this path
                        // the buffer is not cleared.
                        Error = new Error(ErrorCode.ReliableDataChannelOpenError, ex);
                        State = ChannelState.Failed;
                    }
                }
                else
                {
                    // A missing or closed transport fails the channel at once, and nothing is
                    // sent.
                    var msg = "Reliable Data: Inner Sctp transport is either not initialized or is closed";
                    Error = new Error(ErrorCode.ReliableDataChannelOpenError, new Exception(msg));
                    State = ChannelState.Failed;
                }
            }
        }

        /// <summary>
        /// Call when a new channel open request is received.
        /// </summary>
        /// <returns>true when request was accepted, false otherwise</returns>
        internal bool RespondToOpenRequest(Rtc.DcepDataChannelOpen channelOpenRequest)
        {
            lock (_Lock)
            {
                // Copied only for the debug log below.
                long innerId = InnerTransportStreamId;
                if (State != ChannelState.New)
                {
                    Log.Error(String.Format("Reliable Data: Received channel open request on channel {0}, which is not in the New state. Check channel ownership convention.", InnerTransportStreamId.ToString()));
                    // An open request for a channel already past New fails that channel. Such a
                    // request arrives when both sides opened the same stream.
                    State = ChannelState.Failed;
                    return false;
                }
                // The peer's requested type decides ordering, replacing any local setting: the
                // three ordered variants give true and the three unordered give false. Any other
                // type throws to the caller, which in ReceiveSctpMessage is caught and logged.
                switch (channelOpenRequest.ChannelType)
                {
                    case ChannelType.Reliable:
                    case ChannelType.PartialReliableREXMIT:
                    case ChannelType.PartialReliableTimed:
                        {
                            this.Ordered = true;
                            break;
                        }
                    case ChannelType.ReliableUnordered:
                    case ChannelType.PartialReliableREXMITUnordered:
                    case ChannelType.PartialReliableTimedUnordered:
                        {
                            this.Ordered = false;
                            break;
                        }
                    default:
                        {
                            throw new Exception(String.Format("Reliable Data: received open request for a channel of an unknown type {0}", channelOpenRequest.ChannelType.ToString()));
                        }
                }

                // Label and subprotocol are taken from the peer, replacing the values given at
                // construction.
                this.SubProtocol = channelOpenRequest.SubProtocol;
                this.Label = channelOpenRequest.Label;
                Log.Debug(String.Format("Reliable Data: opening channel {0} on request.", innerId.ToString()));

                Sctp.Transport sctpTransport = InnerTransport;
                // The ack has no fields; its bytes are only the message type.
                var rtcChannelAck = new Rtc.DcepDataChannelAck();
                if (sctpTransport != null)
                {
                    Sctp.Message ackMsg = new Sctp.Message(DataBuffer.Wrap(rtcChannelAck.GetBytes()), InnerTransportStreamId)
                    {
                        Unordered = false,
                        PayloadType = GetLongFromSctpPPI(SctpPayloadProtocolIdentifier.WebRtcDcep)
                    };
                    try
                    {
                        // send open confirmation to requester
                        Error result = sctpTransport.SendData(ackMsg);
                        // A non-null ack send result fails the channel and returns, so the
                        // buffer is not flushed and the channel does not move to Open.
                        if (result != null)
                        {
                            Error = result;
                            State = ChannelState.Failed;
                            return false;
                        }
                    }
                    catch (Exception ex)
                    {
                        Error = new Error(ErrorCode.ReliableDataChannelOpenError, ex);
                        State = ChannelState.Failed;
                        return false;
                    }
                }
                else
                {
                    // Without a transport no ack can be sent, so the channel fails and the request
                    // is refused.
                    string msg = String.Format("Reliable Data: Inner Sctp transport is not initialized.");
                    Log.Error(msg);
                    Error = new Error(ErrorCode.ReliableDataChannelOpenError, new Exception(msg));
                    State = ChannelState.Failed;
                    return false;
                }

                // send queued packages now that everything is set
                foreach (var sctpMsg in _OutgoingBuffer)
                {
                    try
                    {
                        sctpMsg.StreamId = InnerTransportStreamId;
                        Error result = sctpTransport.SendData(sctpMsg);
                        if (result != null)
                        {
                            Error = result;
                            State = ChannelState.Failed;
                            return false;
                        }
                    }
                    catch (Exception ex)
                    {
                        Error = new Error(ErrorCode.ReliableDataChannelOpenError, ex);
                        State = ChannelState.Failed;
                        return false;
                    }
                }
                _OutgoingBuffer.Clear();

                // set channel state to open.
                State = ChannelState.Opening;
                State = ChannelState.Open;
            }
            return true;
        }

        /// <summary>
        /// Completes the requesting side of the handshake. Only a channel in Opening accepts the
        /// ack, and the ack's content is not used.
        /// </summary>
        void ProcessChannelOpenAck(Rtc.DcepDataChannelAck ack)
        {
            Sctp.Transport sctpTransport = null;
            lock (_Lock)
            {
                if (State != ChannelState.Opening)
                {
                    Log.Error(String.Format("Reliable Data: Received channel open acknowledgement on channel {0}, but this channel is not in the channel requested state.", InnerTransportStreamId.ToString()));
                    return;
                }

                sctpTransport = InnerTransport;
                // A transport that closed between the request and the ack fails the channel
                // instead of opening it.
                if (sctpTransport == null || sctpTransport.IsClosed)
                {
                    Log.Error(String.Format("Reliable Data: Inner Sctp transport is either not initialized or closed. Cannot process Channel Open Ack message on channel {0}.", InnerTransportStreamId.ToString()));
                    State = ChannelState.Failed;
                    return;
                }

                // clear queued packages now the remote has confirmed that channel is open
                _OutgoingBuffer.Clear();

                // set channel to open state
                State = ChannelState.Open;
                Log.Debug(String.Format("Reliable Data: remote party confirmed opening channel {0}.", InnerTransportStreamId.ToString()));
            }
        }

        /// <summary>
        /// Closes the data channel.
        /// </summary>
        public void Close()
        {
            // Close works from any state, including New and Failed, and only changes state; it
            // sends nothing on the inner transport. Each call raises Closing and then Closed, even
            // on an already Closed channel.
            lock (_Lock)
            {
                State = ChannelState.Closing;
                State = ChannelState.Closed;
            }
        }

        /// <summary>
        /// Gets the amount of data, in bytes, sent over the data channel.
        /// </summary>
        public long BytesSent
        {
            get
            {
                // AtomicLong lets the statistics be read without taking the shared lock.
                return _BytesSent.Value;
            }
        }

        /// <summary>
        /// Gets the number of messages sent over the data channel.
        /// </summary>
        public long MessagesSent
        {
            get
            {
                return _MessagesSent.Value;
            }
        }

        /// <summary>
        /// Gets the amount of data, in bytes, received over the data channel.
        /// </summary>
        public long BytesReceived
        {
            get
            {
                return _BytesReceived.Value;
            }
        }

        /// <summary>
        /// Gets the number of messages received over the data channel.
        /// </summary>
        public long MessagesReceived
        {
            get
            {
                return _MessagesReceived.Value;
            }
        }

        /// <summary>
        /// Sends binary data over the data channel.
        /// </summary>
        public void SendBytes(DataBuffer buffer)
        {
            // Same as the full overload with no success or failure callbacks.
            SendBytes(buffer, null, null);
        }

        /// <summary>
        /// Sends binary data over the data channel.
        /// </summary>
        public void SendBytes(DataBuffer buffer, Action0 onSuccess, Action1<Exception> onFailure)
        {
            // Parse PPI and prepare buffer.
            long ppi;
            // A null or zero-length buffer is replaced by one zero byte tagged WebRtcEmptyBinary.
            // ReceiveSctpMessage turns it back into an empty buffer, and BytesSent grows by 1.
            if (buffer == null || buffer.Length == 0)
            {
                ppi = GetLongFromSctpPPI(SctpPayloadProtocolIdentifier.WebRtcEmptyBinary);
                buffer = DataBuffer.Wrap(new byte[1] { 0 });
            }
            else
            {
                ppi = GetLongFromSctpPPI(SctpPayloadProtocolIdentifier.WebRtcBinary);
            }

            // Null means the message was queued or handed to the transport, not that the peer
            // received it.
            Error result = Dispatch(buffer, ppi, onSuccess, onFailure);
            if (result == null)
            {
                _BytesSent.Add(buffer.Length);
                _MessagesSent.Increment();
            }
            else
            {
                // On error the failure callback is invoked here with the error's exception. The
                // channel is then marked Failed, which the owner's state listener sees.
                var f = onFailure;
                if (f != null)
                {
                    f(result.Exception);
                }
                this.Error = result;
                State = ChannelState.Failed;
            }
        }

        /// <summary>
        /// Sends a string over the data channel.
        /// </summary>
        public void SendString(string message)
        {
            SendString(message, null, null);
        }

        /// <summary>
        /// Sends a string over the data channel.
        /// </summary>
        public void SendString(string message, Action0 onSuccess, Action1<Exception> onFailure)
        {
            // Parse PPI and prepare buffer. 
            DataBuffer raw;
            long ppi;
            // A null or empty string goes out as one zero byte tagged WebRtcEmptyString. Other
            // strings are counted by encoded length: "hé" becomes 3 UTF-8 bytes, so BytesSent
            // grows by 3.
            if (message == null || message.Length == 0)
            {
                raw = DataBuffer.Wrap(new byte[1] { 0 });
                ppi = GetLongFromSctpPPI(SctpPayloadProtocolIdentifier.WebRtcEmptyString);
            }
            else
            {
                raw = DataBuffer.Wrap(Utf8.Encode(message)); // standard unicode
                ppi = GetLongFromSctpPPI(SctpPayloadProtocolIdentifier.WebRtcString);
            }

            Error result = Dispatch(raw, ppi, onSuccess, onFailure);
            if (result == null)
            {
                _BytesSent.Add(raw.Length);
                _MessagesSent.Increment();
            }
            else
            {
                var f = onFailure;
                if (f != null)
                {
                    f(result.Exception);
                }

                this.Error = result;
                State = ChannelState.Failed;
            }
        }

        Error Dispatch(DataBuffer buffer, long ppi, Action0 onSuccess, Action1<Exception> onFailure)
        {
            // The message is built before the lock is taken, with delivery order from Ordered and
            // the callbacks attached for the transport to use.
            Sctp.Message dataMsg = new Sctp.Message(buffer, InnerTransportStreamId)
            {
                Unordered = !this.Ordered,
                OnSuccess = onSuccess,
                OnFailure = onFailure,
                PayloadType = ppi
            };
            lock (_Lock)
            {
                // New queues the message and returns without sending. Opening sends at once but
                // forces ordered delivery, and Open sends as built. Any other state returns a send
                // error without touching the transport.
                switch (State)
                {
                    case ChannelState.New:
                        {
                            // hold messages until channel is open
                            _OutgoingBuffer.Add(dataMsg);
                            // messages get invalid stream id when sent as unordered before the inner channel id is set.
                            // therefore ensure ordered delivery in this channel state.
                            dataMsg.Unordered = false;
                            return null;
                        }
                    case ChannelState.Opening:
                        {
                            // messages get invalid stream id when sent as unordered before the inner channel id is set.
                            // therefore ensure ordered delivery in this channel state.
                            dataMsg.Unordered = false;
                            break;
                        }
                    case ChannelState.Open:
                        {
                            break;
                        }
                    default:
                        {
                            string detail = String.Format("Reliable Data: Attempting to send data on a channel in state {0}.", State.ToString());
                            Log.Error(String.Format(detail));
                            return new Error(ErrorCode.ReliableDataChannelSendError, new Exception(detail));
                        }
                }

            }

            // send on inner transport
            try
            {
                // The transport call runs after the lock is released, so a slow send does not hold
                // up other users of the shared lock. Null is returned both after a send with no
                // error and when no inner transport is set.
                Sctp.Transport sctpTransport = InnerTransport;
                if (sctpTransport != null)
                {
                    Error result = sctpTransport.SendData(dataMsg);
                    if (result != null)
                    {
                        return result;
                    }
                }
                return null;
            }
            catch (Exception ex)
            {
                // Exceptions are turned into a send error that is also stored on the channel;
                // SendBytes and SendString then mark the channel Failed.
                string detail = String.Format("Reliable Data: could not send data: {0}", ex.Message);
                Log.Error(String.Format(detail));
                this.Error = new Error(ErrorCode.ReliableDataChannelSendError, new Exception(detail));
                return this.Error;
            }
        }

        /// <summary>
        /// Route sctp messages to webrtc implementation. 
        /// </summary>
        public void ReceiveSctpMessage(Sctp.Message msg)
        {
            try
            {
                // GetPpiFromLong throws for any payload id outside the five it knows. That lands
                // in the outer catch, and the message is dropped.
                SctpPayloadProtocolIdentifier msgPpi = GetPpiFromLong(msg.PayloadType);
                // Data messages are decoded in any state. DCEP messages go to the handshake branch
                // unless the channel is already Open, where they are rejected.
                if (State == ChannelState.Open || msgPpi != SctpPayloadProtocolIdentifier.WebRtcDcep)
                {
                    // parse and validate message content
                    string newMessage = null;
                    DataBuffer newBuffer = null;
                    if (msgPpi == SctpPayloadProtocolIdentifier.WebRtcEmptyString)
                    {
                        newMessage = String.Empty;
                        _BytesReceived.Add(1L);
                    }
                    else if (msgPpi == SctpPayloadProtocolIdentifier.WebRtcString)
                    {
                        // The whole payload is read as UTF-8 from offset 0; BytesReceived counts
                        // encoded bytes, not characters.
                        newMessage = msg.Payload.ReadUtf8String(0);
                        _BytesReceived.Add(msg.Payload.Length);
                    }
                    else if (msgPpi == SctpPayloadProtocolIdentifier.WebRtcEmptyBinary)
                    {
                        newBuffer = DataBuffer.Wrap(new byte[0]);
                        _BytesReceived.Add(1L);
                    }
                    else if (msgPpi == SctpPayloadProtocolIdentifier.WebRtcBinary)
                    {
                        // The received payload buffer itself is handed to the handler, without a
                        // copy.
                        newBuffer = msg.Payload;
                        _BytesReceived.Add(msg.Payload.Length);
                    }
                    else if (msgPpi == SctpPayloadProtocolIdentifier.WebRtcDcep)
                    {
                        throw new Exception("Reliable Data: received a webrtc dcep message on an open channel. This scenario is not supported.");
                    }
                    else
                    {
                        throw new Exception("Reliable Data: received a reliable data message of an unknown type.");
                    }

                    // Counted only after decoding succeeded, so rejected messages do not raise
                    // MessagesReceived.
                    _MessagesReceived.Increment();

                    // dispatch message to handler.
                    if (newMessage != null)
                    {
                        RaiseReceiveString(newMessage);
                    }
                    else if (newBuffer != null)
                    {
                        RaiseReceiveBinary(newBuffer);
                    }
                }
                else if (msgPpi == SctpPayloadProtocolIdentifier.WebRtcDcep)
                {
                    // Parsing returns null for message types other than open and ack and for
                    // malformed open messages; both are rejected here.
                    var dcepMsg = Rtc.DcepMessage.ParseBytes(msg.Payload);
                    if (dcepMsg == null)
                    {
                        throw new Exception("Reliable Data: received an invalid webrtc message");
                    }
                    if (dcepMsg.MessageType == Rtc.DcepMessageType.DataChannelOpen)
                    {
                        try
                        {
                            // Handshake errors are logged here instead of reaching the outer
                            // catch. The bool returned by RespondToOpenRequest is not used.
                            RespondToOpenRequest((Rtc.DcepDataChannelOpen)dcepMsg);
                        }
                        catch (Exception ex)
                        {
                            Log.Error(String.Format("Reliable Data: could not process incoming channel open request: {0}", ex.Message));
                        }
                    }
                    else if (dcepMsg.MessageType == Rtc.DcepMessageType.DataChannelAck)
                    {
                        try
                        {
                            ProcessChannelOpenAck((Rtc.DcepDataChannelAck)dcepMsg);
                        }
                        catch (Exception ex)
                        {
                            Log.Error(String.Format("Reliable Data: could not process incoming channel open acknowledgement: {0}", ex.Message));
                        }
                    }
                    else
                    {
                        throw new Exception("Reliable Data: received an invalid webrtc message.");
                    }
                }

            }
            catch (Exception exception)
            {
                Log.Error("Reliable Data: Could not process new data.", exception);
                // The channel is not failed on a receive error; it can still send and receive other data.
            }
        }

        /// <summary>
        /// Maps each of the five payload identifiers to its wire number. GetPpiFromLong must stay
        /// its exact inverse, and both throw for anything else.
        /// </summary>
        static internal long GetLongFromSctpPPI(SctpPayloadProtocolIdentifier ppi)
        {
            if (ppi == SctpPayloadProtocolIdentifier.WebRtcBinary)
            {
                return 53L;
            }
            else if (ppi == SctpPayloadProtocolIdentifier.WebRtcDcep)
            {
                return 50L;
            }
            else if (ppi == SctpPayloadProtocolIdentifier.WebRtcEmptyBinary)
            {
                return 57L;
            }
            else if (ppi == SctpPayloadProtocolIdentifier.WebRtcEmptyString)
            {
                return 56L;
            }
            else if (ppi == SctpPayloadProtocolIdentifier.WebRtcString)
            {
                return 51L;
            }
            else
            {
                throw new Exception("Reliable Data: Unknown SCTP WebRTC ppi");
            }
        }

        static internal SctpPayloadProtocolIdentifier GetPpiFromLong(long num)
        {
            if (num == 53L)
            {
                return SctpPayloadProtocolIdentifier.WebRtcBinary;
            }
            else if (num == 50L)
            {
                return SctpPayloadProtocolIdentifier.WebRtcDcep;
            }
            else if (num == 57L)
            {
                return SctpPayloadProtocolIdentifier.WebRtcEmptyBinary;
            }
            else if (num == 56L)
            {
                return SctpPayloadProtocolIdentifier.WebRtcEmptyString;
            }
            else if (num == 51L)
            {
                return SctpPayloadProtocolIdentifier.WebRtcString;
            }
            else
            {
                throw new Exception("Reliable Data: Unknown SCTP WebRTC ppi");
            }
        }
        #endregion
    }
}
