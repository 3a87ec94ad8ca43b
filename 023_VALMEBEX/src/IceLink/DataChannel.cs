/*
 * Binds a public data channel to an inner Reliable.Channel, which does the actual transfer. Inner
 * receive events are forwarded to the base class's raise methods, and inner state changes are
 * mapped onto this channel's state machine. Sends return a promise that resolves from the inner
 * channel's success callback, which also adds the payload length to the sent counters. The inner
 * channel is either supplied by the internal constructor or created when the state lock is
 * replaced. Clean detaches everything and leaves the channel Closed.
 */
using System;
using System.Runtime.InteropServices;
using System.Text;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Represents a logical data channel.
    /// </summary>
    [ComVisible(true)]
    public class DataChannel : DataChannelBase<DataChannel>
    {
        internal VALMEBEX.IceLink.Reliable.Channel InnerDataChannel
        {
            get;
            set;
        }

        /// <summary>
        /// Expects an inner channel to be present, since it unsubscribes from it directly;
        /// afterwards sends reject with "not available".
        /// </summary>
        internal void Clean()
        {
            SetState(DataChannelState.Closed);
            InnerDataChannel.OnStateChange -= ProcessInnerChannelStateChange;
            InnerDataChannel.OnReceiveBinary -= RaiseDataBytes;
            InnerDataChannel.OnReceiveString -= RaiseDataString;
            InnerDataChannel = null;
        }

        /// <summary>
        /// Creates a new reliable, in-order data channel using an empty
        /// sub-protocol field.
        /// </summary>
        /// <param name="label">The label of the channel.</param>
        public DataChannel(string label)
            : this(label, true)
        {
        }

        /// <summary>
        /// Creates a new reliable data channel using an empty sub-protocol
        /// field.
        /// </summary>
        /// <param name="label">The label of the channel.</param>
        /// <param name="ordered">True if in-order delivery.</param>
        public DataChannel(string label, bool ordered)
            : this(label, ordered, string.Empty)
        {
        }

        /// <summary>
        /// Creates a new reliable data channel.
        /// </summary>
        /// <param name="label">The label of the channel.</param>
        /// <param name="ordered">True if in-order delivery.</param>
        /// <param name="subprotocol">The sub-protocol of the channel.</param>
        public DataChannel(string label, bool ordered, string subprotocol)
            : base(label, ordered, subprotocol)
        {
        }

        /// <summary>
        /// InnerDataChannel is set before StateLock so that the lock change, if it fires, attaches
        /// listeners to this channel instead of creating a new one.
        /// </summary>
        internal DataChannel(VALMEBEX.IceLink.Reliable.Channel innerChannel, object stateLock)
            : this(innerChannel.Label, innerChannel.Ordered, innerChannel.SubProtocol)
        {
            InnerDataChannel = innerChannel;
            StateLock = stateLock;
        }

        protected override void ProcessStateLockChange()
        {
            base.ProcessStateLockChange();
            if (InnerDataChannel == null)
            {
                // A channel built through a public constructor gets its inner channel here, bound
                // to the newly assigned lock.
                InnerDataChannel = new VALMEBEX.IceLink.Reliable.Channel(Label, Ordered, Subprotocol, StateLock);
            }
            AttachInnerEventListeners();
        }

        /// <summary>
        /// Unsubscribing before subscribing keeps each handler attached once even if the lock
        /// changes repeatedly.
        /// </summary>
        private void AttachInnerEventListeners()
        {
            InnerDataChannel.OnReceiveBinary -= RaiseDataBytes;
            InnerDataChannel.OnReceiveBinary += RaiseDataBytes;

            InnerDataChannel.OnReceiveString -= RaiseDataString;
            InnerDataChannel.OnReceiveString += RaiseDataString;

            InnerDataChannel.OnStateChange -= ProcessInnerChannelStateChange;
            InnerDataChannel.OnStateChange += ProcessInnerChannelStateChange;
        }

        protected override DataChannel Instance
        {
            get { return this; }
        }

        /// <summary>
        /// The whole encoded message is sent, but only the payload length is counted, e.g. a string
        /// "héllo" counts as 6 UTF-8 bytes.
        /// </summary>
        internal Future<object> SendDataMessage(DataMessage dataMessage)
        {
            Promise<object> outerPromise = new Promise<object>();

            DataBuffer buffer = dataMessage.GetBytes();
            int dataLength = 0;
            if (dataMessage.DataBytes != null)
            {
                dataLength = dataMessage.DataBytes.Length;
            }
            else
            {
                dataLength = Utf8.Encode(dataMessage.DataString).Length;
            }

            // String and binary messages both travel as bytes here, since GetBytes has already
            // produced the buffer.
            PromisedSendDataBytes(buffer, dataLength, outerPromise);

            return outerPromise;
        }

        public override Future<object> SendDataString(string dataString)
        {
            Promise<object> promise = new Promise<object>();
            PrepareAndSendMessage(dataString, promise);
            return promise;
        }

        public override Future<object> SendDataBytes(DataBuffer dataBytes)
        {
            Promise<object> promise = new Promise<object>();
            PrepareAndSendMessage(dataBytes, promise);
            return promise;
        }

        /// <summary>
        /// With no inner channel the promise is rejected, so callers waiting on it still complete.
        /// </summary>
        internal override void PromisedSendDataString(string dataString, int dataLength, Promise<object> promise)
        {
            // Reading the property once keeps the null check and the send on the same reference
            // even if Clean clears it meanwhile.
            var innerDataChannel = InnerDataChannel;
            if (innerDataChannel != null)
            {
                innerDataChannel.SendString(dataString, () =>
                {
                    // Counters change only after the inner channel reports success; a failed send
                    // leaves them untouched.
                    RegisterDataSent(dataLength);
                    promise.Resolve(dataString);
                },
                (ex) =>
                {
                    promise.Reject(ex);
                });
            }
            else
            {
                promise.Reject(new Exception("Data channel is not available."));
            }
        }

        /// <summary>
        /// Same as the string path, but the promise resolves with the buffer that was sent.
        /// </summary>
        internal override void PromisedSendDataBytes(DataBuffer dataBytes, int dataLength, Promise<object> promise)
        {
            var innerDataChannel = InnerDataChannel;
            if (innerDataChannel != null)
            {
                innerDataChannel.SendBytes(dataBytes, () =>
                {
                    RegisterDataSent(dataLength);
                    promise.Resolve(dataBytes);
                },
                (ex) =>
                {
                    promise.Reject(ex);
                });
            }
            else
            {
                promise.Reject(new Exception("Data channel is not available."));
            }
        }

        /// <summary>
        /// Each inner state maps to the same-named outer state; inner states not listed are
        /// ignored, and illegal moves are refused by SetState.
        /// </summary>
        private void ProcessInnerChannelStateChange(VALMEBEX.IceLink.Reliable.Channel channel)
        {
            VALMEBEX.IceLink.Reliable.ChannelState state = channel.State;
            if (state == VALMEBEX.IceLink.Reliable.ChannelState.Opening)
            {
                SetState(DataChannelState.Connecting);
            }
            else if (state == VALMEBEX.IceLink.Reliable.ChannelState.Open)
            {
                SetState(DataChannelState.Connected);
            }
            else if (state == VALMEBEX.IceLink.Reliable.ChannelState.Closing)
            {
                SetState(DataChannelState.Closing);
            }
            else if (state == VALMEBEX.IceLink.Reliable.ChannelState.Closed)
            {
                SetState(DataChannelState.Closed);
            }
            else if (state == VALMEBEX.IceLink.Reliable.ChannelState.Failed)
            {
                SetState(DataChannelState.Failed);
            }
        }

        /// <summary>
        /// Builds a new snapshot from the current counters and state on each call.
        /// </summary>
        internal DataChannelStats GetStats()
        {
            var stats = new DataChannelStats();
            stats.Id = Id;
            stats.Timestamp = DateTime.UtcNow;
            stats.Label = Label;
            stats.Ordered = Ordered;
            stats.Protocol = Subprotocol;
            stats.State = State;
            stats.MessagesSent = MessagesSent;
            stats.MessagesReceived = MessagesReceived;
            stats.BytesSent = BytesSent;
            stats.BytesReceived = BytesReceived;
            return stats;
        }
    }
}
