using System;
using System.Collections.Generic;
using System.Linq;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// A data stream which can be used to exchange non-audiovisual media.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class DataStream : DataStreamBase<DataChannel>
    {
        /// <summary>
        /// Raised outside StateLock once a remotely opened channel has been added and attached, so
        /// handlers never run while holding the lock.
        /// </summary>
        internal event Action1<DataChannel> OnChannel;
        /// <summary>
        /// Defaults to int.MaxValue so a stream that never sets a limit still advertises a positive
        /// size in the SDP.
        /// </summary>
        private long _MaxMessageSize = int.MaxValue;
        private VALMEBEX.IceLink.Reliable.Transport _ReliableDataTransport;
        private DataChannelCollection _Channels = new DataChannelCollection();
        private DataStreamMediaDescriptionManager _DataStreamMediaDescriptionManager = new DataStreamMediaDescriptionManager();

        /// <summary>
        /// Determines which channels should be matched.
        /// </summary>
        public bool LegacyChannelMatching { get; set; }

        internal VALMEBEX.IceLink.Sctp.Transport SctpTransport { get; set; }

        /// <summary>
        /// Gets/sets the maximum SCTP message size this data stream is willing to receive, in bytes.
        /// </summary>
        public long MaxMessageSize {
            get { return _MaxMessageSize; }
            set {
                // Negative values are rejected except the Sctp.Transport.Unset sentinel, which is
                // passed through to negotiation.
                if (value < 0 && value != VALMEBEX.IceLink.Sctp.Transport.Unset) { throw new Exception("Negative values for maximum message size on data streams are invalid."); }
                // Zero is accepted but only warned about, because a zero size rejects SDPs that
                // contain data streams.
                if (value == 0) { Log.Warn("Setting maximum message size of 0 bytes for Data Streams will signal rejection of SDPs containing data streams."); }
                _MaxMessageSize = value;
            }
        }

        /// <summary>
        /// Always reads false; assigning false is a no-op, and only true throws.
        /// </summary>
        public override bool UseSdes { get { return false; } set { if (value) { throw new Exception("SDES encryption is not supported on Data Streams."); } } }
        /// <summary>
        /// Not supported for Data Streams.
        /// </summary>

        public override TransportInfo TransportInfo { get { return null; } }

        /// <summary>
        /// A non-null value subscribes to its OnDataChannel; null unsubscribes from the held
        /// transport and clears it.
        /// </summary>
        internal VALMEBEX.IceLink.Reliable.Transport ReliableDataTransport {
            get { return _ReliableDataTransport; }
            set {
                if (value != null) {
                    _ReliableDataTransport = value;
                    value.OnDataChannel += RaiseNewDataChannel;
                }
                else {
                    if (_ReliableDataTransport != null) {
                        _ReliableDataTransport.OnDataChannel -= RaiseNewDataChannel;
                        _ReliableDataTransport = null;
                    }
                }
            }
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="DataStream"/> class with the given <see cref="DataChannel"/>.
        /// </summary>
        public DataStream(DataChannel channel)
            : this(new DataChannel[] { channel })
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="DataStream"/> class with the given <see cref="DataChannel"/>s.
        /// </summary>
        public DataStream(DataChannel[] channels)
        {
            // Every channel is bound to this stream's Id; a channel that already has a StreamId
            // belongs to another stream and is refused.
            foreach (var channel in channels)
            {
                if (channel.StreamId != null)
                {
                    throw new Exception(string.Format("Data channel ({0}) is already associated with another data stream.", channel.Label));
                }

                AttachToChannel(channel);
            }

            // Channels join the collection only after the whole array has been checked and
            // attached.
            _Channels.AddMany(channels);
        }

        /// <summary>
        /// Gets the data channels in this data stream.
        /// </summary>
        public override DataChannel[] Channels { get { return _Channels.Values; } }
        internal override MediaDescriptionManagerBase MediaDescriptionManager { get { return _DataStreamMediaDescriptionManager; } }

        /// <summary>
        /// After the base handles the bundle change, the SCTP transport is moved onto its
        /// alternative internal transport.
        /// </summary>
        protected internal override void ProcessBundledStateChanged(bool bundled)
        {
            base.ProcessBundledStateChanged(bundled);
            var sctpTransport = SctpTransport;
            if (sctpTransport != null) { sctpTransport.SwitchToAlternativeInternalTransport(); }
        }

        /// <summary>
        /// The base close runs first so the state change reaches the channels before the transports
        /// are dropped.
        /// </summary>
        internal override void Close()
        {
            base.Close();

            SctpTransport = null;
            // Assigning null also detaches the OnDataChannel handler from the reliable transport.
            ReliableDataTransport = null;
        }

        /// <summary>
        /// Handles a channel opened by the remote peer over the reliable transport.
        /// </summary>
        private void RaiseNewDataChannel(Reliable.Channel innerChannel)
        {
             // Built outside the lock but shares StateLock, so the channel and stream guard their
             // state with the same lock.
             var dataChannel = new DataChannel(innerChannel, StateLock);

             lock (StateLock)
             {
                  _Channels.Add(dataChannel);
                  AttachToChannel(dataChannel);
                  dataChannel.ConnectionId = ConnectionId; // set value even if not negotiated yet.
                  dataChannel.GetRemoteConnectionInfo = GetRemoteConnectionInfo;
             }

             var onChannel = OnChannel;
             if (onChannel != null) { onChannel(dataChannel); }
        }

        protected internal override void ProcessCachedSettings()
        {
            base.ProcessCachedSettings();
        }

        /// <summary>
        /// The requirements are built from the current port and size, so the SDP reflects whatever
        /// is set at call time.
        /// </summary>
        internal override VALMEBEX.IceLink.Sdp.MediaDescription CreateSdpMediaDescription(VALMEBEX.IceLink.Sdp.Message sdpMessage, bool supportSdes, bool isOffer, bool isRenegotiation, BundlePolicy bundlePolicy)
        {
            var mediaReq = new DataStreamMediaDescriptionRequirements()
            {
                SctpPort = this.SctpPort,
                MaxMessageSize = this.MaxMessageSize
            };

            PopulateProperties(mediaReq);
            return _DataStreamMediaDescriptionManager.CreateSdpMediaDescription(mediaReq, sdpMessage, isOffer, isRenegotiation);
        }

        internal override Error ProcessSdpMediaDescription(VALMEBEX.IceLink.Sdp.Message sdpMessage, VALMEBEX.IceLink.Sdp.MediaDescription sdpMediaDescription, int index, bool isLocalDescription, bool isOffer, bool isRenegotiation)
        {
            var mediaReq = new DataStreamMediaDescriptionRequirements()
            {
                SctpPort = this.SctpPort,
                MaxMessageSize = this.MaxMessageSize
            };
            PopulateProperties(mediaReq);

            // If processing fails, the method returns before the port, the message size or the
            // properties change.
            var err = _DataStreamMediaDescriptionManager.ProcessSdpMediaDescription(mediaReq, sdpMessage, index, isLocalDescription, isRenegotiation, isOffer);
            if (err != null) { return err; }

            // check if the processed SCTP port differs from this SCTP stream is configured to use. 
            SctpPort = _DataStreamMediaDescriptionManager.SctpPort;

            // check if the processed Message Size differs from this SCTP stream is configured to use. 
            var negotiatedMaxMessageSize = _DataStreamMediaDescriptionManager.MaxMessageSize;
            var sctpTransport = SctpTransport;
            // Only a positive size or the Unset sentinel reaches the transport; zero and other
            // negative values are ignored.
            if (negotiatedMaxMessageSize == Sctp.Transport.Unset || negotiatedMaxMessageSize > 0)
            {
                // values of 0 are intentionally managed and set by the SCTP stream and not negotiated.
                // poorly behaved implementations may of set their message size to 0 which would be invalid here. Unset is also invalid.
                if (sctpTransport != null) { sctpTransport.MaxMessageSize = negotiatedMaxMessageSize; }
            }

            UpdateProperties(isRenegotiation, isOffer, isLocalDescription);
            return null;
        }

        /// <summary>
        /// Gets/sets the SCTP port for a Data Stream.
        /// </summary>
        public int SctpPort
        {
            // Reads 5000 while no SCTP transport is set; setting the port then throws instead.
            get { return (SctpTransport != null) ? SctpTransport.Port : 5000; }
            set {
                if (SctpTransport != null) { SctpTransport.Port = value; }
                else { throw new Exception(string.Format("Attempting to set SCTP port, but the SCTP Transport for Data Stream {0} is not set.", Id)); }
            }
        }

        /// <summary>
        /// Builds a point-in-time snapshot; transport stats are added only when CoreTransportRtp is
        /// present.
        /// </summary>
        internal DataStreamStats GetStats()
        {
            var channelStats = new List<DataChannelStats>();
            foreach (var channel in this.Channels) { channelStats.Add(channel.GetStats()); }
            var stats = new DataStreamStats()
            {
                Id = Id,
                Timestamp = DateTime.UtcNow,
                Type = Type,
                Channels = channelStats.ToArray(),
                MessagesSent = MessagesSent,
                MessagesReceived = MessagesReceived,
                BytesSent = BytesSent,
                BytesReceived = BytesReceived
            };
            var transport = CoreTransportRtp;
            if (transport != null) { stats.Transport = transport.GetStats(); }

            return stats;
        }
    }
}
