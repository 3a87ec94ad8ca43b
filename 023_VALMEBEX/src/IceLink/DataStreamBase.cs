using System;
using System.Collections.Generic;
using System.Linq;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// The base class for data streams.
    /// </summary>
    /// <typeparam name="TDataChannel">The type of data channels utilized by this data stream.</typeparam>
    [System.Runtime.InteropServices.ComVisible(true)]
    public abstract class DataStreamBase<TDataChannel> : Stream, IDataStream<TDataChannel>, IStream
        where TDataChannel : DataChannelBase<TDataChannel>
    {
        /// <summary>
        /// Atomic counters let channel send and receive events update totals without taking
        /// StateLock.
        /// </summary>
        private AtomicLong _MessagesSent = new AtomicLong();
        private AtomicLong _MessagesReceived = new AtomicLong();
        private AtomicLong _BytesSent = new AtomicLong();
        private AtomicLong _BytesReceived = new AtomicLong();
        private Function1<string, object> _GetRemoteConnectionInfo;
        private string _ObsoleteCanonicalName;

        /// <summary>
        /// Gets the data channels in this data stream.
        /// </summary>
        public abstract TDataChannel[] Channels { get; }
        
        /// <summary>
        /// Initializes a new instance of the DataStreamBase class.
        /// </summary>
        public DataStreamBase() : base(StreamType.Application)
        {
        }

        internal Function1<string, object> GetRemoteConnectionInfo
        {
            get { return _GetRemoteConnectionInfo; }
            // Under StateLock, a changed delegate is pushed to every current channel; assigning
            // the same value does nothing.
            set {
                lock (StateLock) {
                    if (_GetRemoteConnectionInfo != value) {
                        _GetRemoteConnectionInfo = value;
                        foreach (TDataChannel channel in Channels) {
                            channel.GetRemoteConnectionInfo = value;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Gets the label for this stream. If a label has not been set, one will be generated based on the stream's media type, format, and count.
        /// </summary>
        public override string Label { get { return "Data Stream"; } }

        /// <summary>
        /// Gets the canonical name of the data stream.
        /// </summary>
        [Obsolete]
        public string CanonicalName
        {
            // Every read logs a deprecation warning.
            get
            {
                Log.Warn("Getting the value of DataStream.CanonicalName is deprecated and will be removed in a future release.");
                return _ObsoleteCanonicalName;
            }
        }

        /// <summary>
        /// The only way the obsolete canonical name gets a value.
        /// </summary>
        internal void SetCanonicalName(string canonicalName)
        {
            _ObsoleteCanonicalName = canonicalName;
        }

        /// <summary>
        /// Gets the direction of the data stream.
        /// </summary>
        public override StreamDirection Direction { get { return StreamDirection.SendReceive; } }

        /// <summary>
        /// Gets the direction that media is desired to flow from this endpoint (the offerer), to the remote endpoint (the answerer).
        /// </summary>
        public override StreamDirection LocalDirection
        {
            get { return StreamDirection.SendReceive; }
            // Only SendReceive is accepted, and assigning it changes nothing.
            set { if (value != StreamDirection.SendReceive) { throw new Exception("Local direction other than SendReceive for DataStreams is not currently supported."); } }
        }

        /// <summary>
        /// Gets the direction that media is desired to flow from the remote endpoint (the answerer) to here (the offerer).
        /// </summary>
        public override StreamDirection RemoteDirection {
            get { return StreamDirection.SendReceive; }
            // Same rule as LocalDirection; only SendReceive is allowed.
            internal set { if (value != StreamDirection.SendReceive) { throw new Exception("Remote direction other than SendReceive for DataStreams is not currently supported."); } }
        }

        internal override StreamDirection DirectionCapabilities { get { return StreamDirection.SendReceive; } }

        /// <summary>
        /// Change the direction of this data stream. Attempts to alter Stream Direction of a Data Stream will result in an error.
        /// </summary>
        /// <param name="newDirection">Direction other than <see cref="VALMEBEX.IceLink.StreamDirection.SendReceive"/> will return an error.</param>
        /// <returns>Error encompassing the rejection of the attempt to alter Stream Direction for a Data Stream.</returns>
        public override Error ChangeDirection(StreamDirection newDirection)
        {
            // Returns the error for every argument, SendReceive included.
            return new Error(ErrorCode.DataStreamDirectionCannotBeChanged, new Exception("Changes to Stream Direction of Data Streams are not permitted."));
        }

        /// <summary>
        /// Gets the current number of messages sent on this data stream.
        /// </summary>
        public long MessagesSent { get { return _MessagesSent.Value; } }
        /// <summary>
        /// Gets the current number of messages received on this data stream.
        /// </summary>
        public long MessagesReceived { get { return _MessagesReceived.Value; } }
        /// <summary>
        /// Gets the current number of bytes sent on this data stream.
        /// </summary>
        public long BytesSent { get { return _BytesSent.Value; } }
        /// <summary>
        /// Gets the current number of bytes received on this data stream.
        /// </summary>
        public long BytesReceived { get { return _BytesReceived.Value; } }

        /// <summary>
        /// Each call counts one message and adds its length to the byte total.
        /// </summary>
        protected void RegisterDataSent(int dataLength)
        {
            _MessagesSent.Increment();
            _BytesSent.Add(dataLength);
        }
     
        protected void RegisterDataReceived(int dataLength)
        {
            _MessagesReceived.Increment();
            _BytesReceived.Add(dataLength);
        }

        /// <summary>
        /// Gets a stream info object describing this data stream.
        /// </summary>
        public DataStreamInfo Info
        {
            get
            {
                var channelInfo = new List<DataChannelInfo>();
                foreach (var channel in this.Channels)
                {
                    channelInfo.Add(channel.Info);
                }
                return new DataStreamInfo()
                {
                    Id = this.Id,
                    Tag = this.Tag,
                    Channels = channelInfo.ToArray()
                };
            }
        }

        /// <summary>
        /// When the lock changes, each channel gets the new lock and the current ConnectionId.
        /// AttachToChannel acts only on channels with no StreamId, so already attached ones are not
        /// changed by it.
        /// </summary>
        protected override void ProcessStateLockChange()
        {
            base.ProcessStateLockChange();

            var channels = Channels;
            if (channels != null)
            {
                foreach (var channel in channels) {
                    AttachToChannel(channel);
                    channel.ConnectionId = ConnectionId; // set value even if not negotiated yet.
                    channel.StateLock = StateLock;
                }
            }
        }

        /// <summary>
        /// Binds only unowned channels. Removing each handler before adding it leaves exactly one
        /// subscription, so no message is counted twice.
        /// </summary>
        protected void AttachToChannel(TDataChannel channel)
        {
            if (channel.StreamId == null)
            {
                channel.StreamId = Id;
                channel.OnDataSent -= RegisterDataSent;
                channel.OnDataSent += RegisterDataSent;
                channel.OnDataReceived -= RegisterDataReceived;
                channel.OnDataReceived += RegisterDataReceived;
            }
        }

        /// <summary>
        /// Only Closing, Closed and Failed are passed on to channels; other stream states leave
        /// channel state as it is.
        /// </summary>
        protected override void ProcessStateChange()
        {
            base.ProcessStateChange();

            var channels = Channels;
            if (channels != null)
            {
                foreach (var channel in channels)
                {
                    if (State == StreamState.Closing) { channel.SetState(DataChannelState.Closing); }
                    else if (State == StreamState.Closed) { channel.SetState(DataChannelState.Closed); }
                    else if (State == StreamState.Failed) { channel.SetState(DataChannelState.Failed); }
                }
            }
        }
    }
}
