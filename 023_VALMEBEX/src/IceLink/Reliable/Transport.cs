/*
 * Multiplexes data channels over one SCTP transport. It registers channels, opens them when this
 * side is the offerer, routes each incoming SCTP message to the channel for its stream id, and
 * creates a channel when the peer sends an open request on an unknown stream. In legacy mode
 * channels pair by index, with stream ids fixed at construction; otherwise they match by label and
 * get stream ids from Start or from the peer's request. Channel state changes fold into the
 * transport's state: Connected once every stream-id channel is Open, Failed when any fails. The
 * creator's lock object is shared with every channel.
 */
using System;
using System.Collections.Generic;
using VALMEBEX.IceLink.Sctp;

namespace VALMEBEX.IceLink.Reliable
{
    internal class Transport
    {
        #region Fields

        /// <summary>
        /// Passed to every channel this class creates, so transport and channel state changes
        /// serialize on one monitor.
        /// </summary>
        private object _Lock;
        /// <summary>
        /// Set by Start; in label-matching mode it picks odd or even stream ids.
        /// </summary>
        private bool _IsDtlsServer;
        private bool _IsOfferer;
        /// <summary>
        /// Gets the ID.
        /// </summary>
        public string Id { get; private set; }
        TransportState _State;

        /// <summary>
        /// Keyed by the decimal string of the stream id. In label-matching mode a channel enters
        /// this map only once it has an id.
        /// </summary>
        Dictionary<string, Channel> _ChannelsByInnerStreamId;
        /// <summary>
        /// Filled only in label-matching mode. Dictionary.Add makes duplicate labels throw.
        /// </summary>
        Dictionary<string, Channel> _ChannelsByLabel;

        /// <summary>
        /// underlying transport for reliable messages
        /// </summary>
        public Sctp.Transport InnerTransport { get; set; }

        /// <summary>
        /// Gets the underlying protocol.
        /// </summary>
        public SctpProtocol Protocol { get; private set; }

        /// <summary>
        /// Fixed by the constructor; it picks between index pairing and label matching for all
        /// later calls.
        /// </summary>
        bool _LegacyMatching { get; set; }

        public Error Error { get; private set; }

        public TransportState State
        {
            get
            {
                return _State;
            }
            set
            {
                // Compares and raises under the shared lock, so setting the current state again
                // raises nothing.
                lock (_Lock)
                {
                    if (_State != value)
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
        public event Action1<Transport> OnStateChange;
        void RaiseStateChange()
        {
            Action1<Transport> onStateChange = OnStateChange;
            if (onStateChange != null) onStateChange(this);
        }

        /// <summary>
        /// Fires when remote peer requests opening a new reliable data channel.
        /// User must assign event handlers for received data messages to this channel.
        /// </summary>
        public event Action1<Channel> OnDataChannel;

        #endregion

        #region Methods

        /// <summary>
        /// Stops data transport and closes all channels.
        /// </summary>
        public void Stop()
        {
            lock (_Lock)
            {
                // Closing is raised first so listeners see Closing and then Closed around the
                // channel shutdown.
                this.State = TransportState.Closing;

                // unregister incoming message handler
                InnerTransport.OnMessage = null;

                // With OnMessage cleared, no more messages are routed in. Only channels with a
                // stream-id entry are unsubscribed and closed, and unsubscribing first keeps their
                // Closing and Closed changes out of ProcessChannelStateChange.
                foreach (var channel in _ChannelsByInnerStreamId.Values)
                {
                    channel.OnStateChange -= this.ProcessChannelStateChange;
                    channel.Close();
                }
                this.State = TransportState.Closed;
            }
        }

        /// <summary>
        /// Starts the data transport.
        /// </summary>
        public bool Start(bool isDtlsServer, bool isOfferer)
        {
            lock (_Lock)
            {
                // The flags are stored before the state check, so a rejected second call still
                // overwrites them.
                this._IsDtlsServer = isDtlsServer;
                this._IsOfferer = isOfferer;

                // Start succeeds once, from New; later calls return false without opening
                // anything.
                if (State != TransportState.New)
                {
                    return false;
                }

                State = TransportState.Opening;

                // The answering side opens nothing here; its channels open when the peer's
                // requests arrive through ProcessIncomingSctpMessage.
                if (_IsOfferer)
                {
                    if (_LegacyMatching)
                    {
                        // offerer: open each channel
                        foreach (var channel in _ChannelsByInnerStreamId.Values)
                        {
                            // Legacy channels already carry the odd ids given in the constructor.
                            OpenChannel(channel);
                        }
                    }
                    else
                    {
                        // offerer: open each channel with label-matching enforced
                        // Spec sim: https://datatracker.ietf.org/html/draft-ietf-rtcweb-data-protocol-09 - 3.4.2.1

                        int normalizedId = 0;
                        foreach (var channel in _ChannelsByLabel.Values)
                        {
                            // The DTLS server takes odd ids and the client even ones. For example,
                            // the third label (normalizedId 2) gets 1 + 4 = 5 on the server and 4
                            // on the client; ids follow the enumeration order of _ChannelsByLabel.
                            channel.InnerTransportStreamId = (_IsDtlsServer ? 1 : 0) + (normalizedId * 2);
                            _ChannelsByInnerStreamId.Add(channel.InnerTransportStreamId.ToString(), channel);
                            OpenChannel(channel);
                            normalizedId++;
                        }
                    }
                }
                return true;
            }
        }

        void ProcessChannelStateChange(Channel channel)
        {
            // The channel state is read before the lock is taken.
            ChannelState curState = channel.State;
            lock (_Lock)
            {
                // An Open channel triggers a scan of all stream-id channels. With three channels,
                // two Open and one Opening, the state stays as it is; once the third opens, the
                // transport becomes Connected.
                if (curState == ChannelState.Open)
                {
                    bool nowConnected = true;
                    bool nowFailed = false;
                    foreach (var chan in _ChannelsByInnerStreamId.Values)
                    {
                        nowConnected &= (chan.State == ChannelState.Open);
                        if (chan.State == ChannelState.Failed)
                        {
                            // If several channels have failed, Error ends up holding the last one
                            // enumerated.
                            this.Error = chan.Error;
                            nowFailed = true;
                        }
                    }

                    if (nowFailed)
                    {
                        State = TransportState.Failed;
                    }
                    else if (nowConnected)
                    {
                        State = TransportState.Connected;
                    }
                }
                else if (curState == ChannelState.Failed)
                {
                    // Any single channel failure fails the whole transport and copies that
                    // channel's error.
                    this.Error = channel.Error;
                    State = TransportState.Failed;
                }
            }
        }

        /// <summary>
        /// Handle for messages received over the inner Sctp transport.
        /// </summary>
        void ProcessIncomingSctpMessage(Sctp.Message msg)
        {
            bool channelWasPreviouslyUnknown = false;
            int innerStreamId = msg.StreamId;
            // Channels are looked up by the string form of the SCTP stream id.
            string innerStreamIdKey = innerStreamId.ToString();
            string label = null;
            try
            {
                Channel channel = null;
                lock (_Lock)
                {
                    // A known stream id skips straight to delivery; everything below runs only for
                    // streams not yet mapped.
                    if (!_ChannelsByInnerStreamId.TryGetValue(innerStreamIdKey, out channel))
                    {
                        // received message for a stream id that we have not assigned yet
                        // parse and handle open chanel request as specified in Spec sim: https://datatracker.ietf.org/html/draft-ietf-rtcweb-data-protocol-09 - 6.1
                        var openChannelRequest = Rtc.DcepMessage.TryParseAsDataChannelOpenMessage(msg);
                        if (openChannelRequest != null)
                        {
                            // Ordered when the requested type is one of the three ordered
                            // variants, matching RespondToOpenRequest.
                            bool ordered = openChannelRequest.ChannelType == ChannelType.Reliable ||
                                openChannelRequest.ChannelType == ChannelType.PartialReliableREXMIT ||
                                openChannelRequest.ChannelType == ChannelType.PartialReliableTimed;
                            label = openChannelRequest.Label;
                            // In label-matching mode a local channel with the same label takes
                            // this stream id, with ordering ORed and an existing subprotocol kept.
                            // RespondToOpenRequest then replaces Ordered, Label and SubProtocol
                            // from the request, and it fails the channel if that channel is no
                            // longer New.
                            if (!_LegacyMatching && _ChannelsByLabel.TryGetValue(label, out channel))
                            {
                                // label matches a known channel
                                channel.InnerTransportStreamId = msg.StreamId;
                                _ChannelsByInnerStreamId.Add(innerStreamIdKey, channel);
                                channel.Ordered = channel.Ordered | ordered;
                                channel.SubProtocol = channel.SubProtocol ?? openChannelRequest.SubProtocol;
                            }

                            if (channel == null)
                            {
                                // new channel
                                Log.Debug(String.Format("Reliable Data: remote peer requested communication on channel {0} with label {1}, which has not yet been created. Creating a new channel.", innerStreamIdKey, label));
                                // The new channel shares this transport's lock, like the channels
                                // given to the constructor.
                                channel = new Channel(openChannelRequest.Label, ordered, openChannelRequest.SubProtocol, _Lock);
                                channelWasPreviouslyUnknown = true;
                                // Registration sets the channel's InnerTransport, which it needs
                                // to send the ack during ReceiveSctpMessage.
                                if (_LegacyMatching)
                                {
                                    RegisterChannelLegacy(msg.StreamId, innerStreamIdKey, channel);
                                }
                                else
                                {
                                    _ChannelsByInnerStreamId.Add(innerStreamIdKey, channel);
                                    channel.InnerTransportStreamId = msg.StreamId;
                                    RegisterChannel(channel);
                                }

                                // Raised under the lock and before the open request reaches the
                                // channel, so handlers can attach receive events before any data
                                // arrives.
                                var onDataChannel = OnDataChannel;
                                if (onDataChannel != null)
                                {
                                    // call event handler and give it a change to 
                                    // assign event handler to channel.OnReceiveBinary/String
                                    onDataChannel(channel);
                                }
                            }
                        }
                        else
                        {
                            // unknown stream id with no open request.
                            Log.Debug(String.Format("Reliable Data: attempt to communicate on an unassigned channel {0}.", innerStreamIdKey));
                            // Messages on an unmapped stream that are not open requests are
                            // dropped.
                            return;
                        }
                    }
                }

                // deal with received message
                channel.ReceiveSctpMessage(msg);
            }
            catch (Exception ex)
            {
                // ReceiveSctpMessage, called outside the lock, catches its own errors. This catch
                // therefore sees failures in the locked block, such as a duplicate label, a
                // duplicate stream id, or an exception from an OnDataChannel handler.
                Log.Error("Reliable Data: Could not process incoming Sctp Message.", ex);
                // Only a channel created by this call is rolled back; label-matched channels stay
                // registered.
                if (channelWasPreviouslyUnknown)
                {
                    lock (_Lock)
                    {
                        _ChannelsByInnerStreamId.Remove(innerStreamIdKey);
                        if (label != null)
                        {
                            _ChannelsByLabel.Remove(label);
                        }
                    }
                }
            }
        }

        void OpenChannel(Channel channel)
        {
            channel.Open();
        }

        public Transport(object lockObject, Sctp.Transport innerTransport, Channel[] channels, bool legacyMatching)
        {
            _Lock = lockObject;
            Id = VALMEBEX.IceLink.Utility.GenerateId();
            State = TransportState.New;
            _ChannelsByInnerStreamId = new Dictionary<string, Channel>();
            _ChannelsByLabel = new Dictionary<string, Channel>();
            Protocol = SctpProtocol.RtcDataChannelSctpProtocol;
            InnerTransport = innerTransport;
            // Legacy pairing assigns ids by array index only: channels 0, 1 and 2 get 1, 3 and 5,
            // whatever the DTLS role.
            if (legacyMatching)
            {
                // no matching labels enforced
                // Spec sim: https://datatracker.ietf.org/html/draft-ietf-rtcweb-data-protocol-09 - 3.4.2.2

                // enter each channel assuming normalized inner transport ids
                Channel channel = null;
                for (int chanIndex = 0; chanIndex < channels.Length; chanIndex++)
                {
                    channel = channels[chanIndex];

                    // inner stream ids are always odd
                    int innerStreamId = (chanIndex * 2) + 1;
                    RegisterChannelLegacy(innerStreamId, innerStreamId.ToString(), channel);
                }
            }
            else
            {
                try
                {
                    foreach (var channel in channels)
                    {
                        // enter each channel               
                        RegisterChannel(channel);
                    }
                }
                catch (Exception)
                {
                    // A duplicate label makes Dictionary.Add throw, and that is reported as this
                    // configuration error.
                    throw new Exception("Could not prepare ReliableTransport for data stream. Data channels within data stream must have unique labels. If index-based matching of data channels is required, set DataStream.LegacyDataChannelMatching to true.");
                }
            }
            _LegacyMatching = legacyMatching;

            // The message handler is installed last, after every channel is registered.
            InnerTransport.OnMessage = new Action1<Sctp.Message>(ProcessIncomingSctpMessage);
        }

        void RegisterChannelLegacy(int intId, string stringId, Channel channel)
        {
            channel.InnerTransport = InnerTransport;
            channel.InnerTransportStreamId = intId;
            _ChannelsByInnerStreamId.Add(stringId, channel);
            channel.OnStateChange -= this.ProcessChannelStateChange;
            // Removing before adding keeps one subscription even if a channel is registered twice.
            channel.OnStateChange += this.ProcessChannelStateChange;
        }
        /// <summary>
        /// No stream id is set here; in label-matching mode it comes from Start or from the peer's
        /// open request.
        /// </summary>
        void RegisterChannel(Channel channel)
        {
            _ChannelsByLabel.Add(channel.Label, channel);
            channel.InnerTransport = InnerTransport;
            channel.OnStateChange -= this.ProcessChannelStateChange;
            channel.OnStateChange += this.ProcessChannelStateChange;
        }
        #endregion
    }
}
