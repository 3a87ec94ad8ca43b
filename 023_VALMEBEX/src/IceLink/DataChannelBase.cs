using System;
using System.Diagnostics;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Represents a logical data channel.
    /// </summary>
    [ComVisible(true)]
    public abstract class DataChannelBase<TDataChannel> : Dynamic, IDataChannel<TDataChannel>
    {
        /// <summary>
        /// The id is created per instance at construction and never changes.
        /// </summary>
        private string _Id = Utility.GenerateId();
        private DataChannelStateMachine _StateMachine;
        /// <summary>
        /// Replaced by the owner through StateLock so that several objects can serialize their
        /// state changes on one lock.
        /// </summary>
        private object _StateLock = new object();
        /// <summary>
        /// Atomic counters let send and receive callbacks on different threads update stats without
        /// taking the state lock.
        /// </summary>
        private AtomicLong _MessagesSent = new AtomicLong();
        private AtomicLong _MessagesReceived = new AtomicLong();
        private AtomicLong _BytesSent = new AtomicLong();
        private AtomicLong _BytesReceived = new AtomicLong();

        protected abstract TDataChannel Instance
        {
            get;
        }

        /// <summary>
        /// Sends a string message.
        /// </summary>
        public abstract Future<object> SendDataString(string dataString);

        /// <summary>
        /// Sends a binary message.
        /// </summary>
        public abstract Future<object> SendDataBytes(DataBuffer dataBytes);

        internal abstract void PromisedSendDataString(string dataString, int dataLength, Promise<object> promise);

        internal abstract void PromisedSendDataBytes(DataBuffer dataBytes, int dataLength, Promise<object> promise);

        /// <summary>
        /// Gets the id of the data channel.
        /// </summary>
        /// <returns>The id.</returns>
        public string Id
        {
            get
            {
                return _Id;
            }
        }

        /// <summary>
        /// Gets the id of the data stream this channel is associated with.
        /// </summary>
        /// <returns>The id.</returns>
        public string StreamId
        {
            get;
            internal set;
        }

        /// <summary>
        /// Gets the id of the connection this channel is associated with.
        /// </summary>
        /// <returns>The id.</returns>
        public string ConnectionId
        {
            get;
            internal set;
        }

        /// <summary>
        /// Gets the label.
        /// </summary>
        /// <returns>The label.</returns>
        public string Label
        {
            get;
            private set;
        }

        /// <summary>
        /// Indicates whether or not messages should be delivered in-order.
        /// </summary>
        /// <returns>True if in order.</returns>
        public bool Ordered
        {
            get;
            private set;
        }

        /// <summary>
        /// Gets the sub-protocol.
        /// </summary>
        /// <returns>The sub-protocol.</returns>
        public string Subprotocol
        {
            get;
            private set;
        }

        /// <summary>
        /// Gets or sets the a callback to be invoked when a data message is
        /// received.
        /// </summary>
        /// <returns>The callback.</returns>
        public Action1<DataChannelReceiveArgs> OnReceive
        {
            get;
            set;
        }

        /// <summary>
        /// Assigning a different lock runs ProcessStateLockChange; assigning the same object does
        /// nothing.
        /// </summary>
        internal object StateLock
        {
            get
            {
                return _StateLock;
            }
            set
            {
                if (_StateLock != value)
                {
                    _StateLock = value;
                    ProcessStateLockChange();
                }
            }
        }

        protected virtual void ProcessStateLockChange()
        {
        }

        /// <summary>
        /// Gets or sets the a callback to be invoked when the state changes.
        /// </summary>
        /// <returns>The callback.</returns>
        public event Action1<TDataChannel> OnStateChange;

        /// <summary>
        /// Indicates whether or not the channel is in the process of
        /// terminating.
        /// </summary>
        /// <returns>True if terminating.</returns>
        public bool IsTerminating
        {
            // Checks only Closing; use IsTerminated for the final states.
            get
            {
                return State == DataChannelState.Closing;
            }
        }

        /// <summary>
        /// Indicates whether or not the channel is terminated.
        /// </summary>
        /// <returns>True if terminated.</returns>
        public bool IsTerminated
        {
            get
            {
                return State == DataChannelState.Closed ||
                    State == DataChannelState.Failed;
            }
        }

        /// <summary>
        /// Indicates whether or not the channel is in the process of
        /// terminating or is terminated.
        /// </summary>
        /// <returns>True if terminating or terminated.</returns>
        public bool IsTerminatingOrTerminated
        {
            get
            {
                return IsTerminating || IsTerminated;
            }
        }

        private void LogInvalidStateTransition(DataChannelState state)
        {
            if (Log.IsDebugEnabled) Log.Debug(string.Format("Data channel {0} ({1}) state for stream {2} for connection {3} is currently {4}. Cannot transition to {5} state.",
                Id,
                Label,
                StreamId,
                ConnectionId,
                State.ToString().ToLower(),
                state.ToString().ToLower()));
        }

        /// <summary>
        /// Gets the state of the data channel.
        /// </summary>
        /// <returns>The state.</returns>
        public DataChannelState State
        {
            get
            {
                // Read without the state lock, so it can be out of date while a transition is
                // running.
                return _StateMachine.State;
            }
        }

        /// <summary>
        /// Returns false when no transition happened; repeats of the current state and closing an
        /// already ended channel are ignored without logging.
        /// </summary>
        internal bool SetState(DataChannelState state)
        {
            lock (StateLock)
            {
                // The state machine decides what is allowed; every refusal returns false whether
                // or not it is logged.
                if (!_StateMachine.Transition(state))
                {
                    //if the target state is the same as the current state, just ignore
                    if (state == this.State ||

                        //if it's trying to close a channel that's already been closed or has failed, just ignore
                        (state == DataChannelState.Closing &&
                        (this.State == DataChannelState.Closed ||
                        this.State == DataChannelState.Failed)))
                    {
                        return false;
                    }

                    //otherwise this is a real error
                    LogInvalidStateTransition(state);
                    return false;
                }

                if (Log.IsInfoEnabled)
                {
                    // Reached only after a successful transition, so State is already the new
                    // state here.
                    if (State == DataChannelState.Connected)
                    {
                        Log.Info(string.Format("Data channel {0} ({1} for stream {2} for connection {3} took {4}ms to connect.",
                            Id,
                            Label,
                            StreamId,
                            ConnectionId,
                            _StateMachine.LastStateMillis.ToString()));
                    }

                    Log.Info(string.Format("Setting data channel {0} ({1}) state for stream {2} for connection {3} to {4}.",
                        Id,
                        Label,
                        StreamId,
                        ConnectionId,
                        State.ToString().ToLower()));
                }

                // Handlers run while the state lock is held, so a handler that waits on another
                // thread needing this lock can deadlock.
                RaiseStateChange();
                ProcessStateChange();
            }
            return true;
        }

        private void RaiseStateChange()
        {
            var theEvent = OnStateChange;
            if (theEvent != null)
            {
                try
                {
                    // Exceptions from handlers are logged and swallowed so they cannot undo the
                    // transition or skip ProcessStateChange.
                    theEvent(Instance);
                }
                catch (Exception ex)
                {
                    Log.Error(string.Format("Exception occurred while raising state change to the application code for data stream {0}.", Id), ex);
                }
            }
        }

        protected virtual void ProcessStateChange()
        {
        }

        /// <summary>
        /// Creates a new data channel.
        /// </summary>
        /// <param name="label">The channel label.</param>
        /// <param name="ordered">Whether or not messages should be delivered in-order.</param>
        /// <param name="subprotocol">The channel sub-protocol.</param>
        public DataChannelBase(string label, bool ordered, string subprotocol)
        {
            Label = label;
            Ordered = ordered;
            Subprotocol = subprotocol;
            _StateMachine = new DataChannelStateMachine();
        }

        /// <summary>
        /// Gets the number of sent messages.
        /// </summary>
        /// <returns>The number of sent messages.</returns>
        public long MessagesSent
        {
            get
            {
                return _MessagesSent.Value;
            }
        }

        /// <summary>
        /// Gets the number of received messages.
        /// </summary>
        /// <returns>The number of received messages.</returns>
        public long MessagesReceived
        {
            get
            {
                return _MessagesReceived.Value;
            }
        }

        /// <summary>
        /// Gets the amount of sent bytes.
        /// </summary>
        /// <returns>The amount of sent bytes.</returns>
        public long BytesSent
        {
            get
            {
                return _BytesSent.Value;
            }
        }

        /// <summary>
        /// Gets the amount of received bytes.
        /// </summary>
        /// <returns>The amount of received bytes.</returns>
        public long BytesReceived
        {
            get
            {
                return _BytesReceived.Value;
            }
        }

        /// <summary>
        /// Called when a piece of data was sent.
        /// </summary>
        internal event Action1<int> OnDataSent;

        /// <summary>
        /// Called when a piece of data was received.
        /// </summary>
        internal event Action1<int> OnDataReceived;

        /// <summary>
        /// The OnDataSent event fires before the counters change, so a handler sees the totals from
        /// before this message.
        /// </summary>
        protected void RegisterDataSent(int dataLength)
        {
            var theEvent = this.OnDataSent;
            if (theEvent != null)
            {
                theEvent(dataLength);
            }
            _MessagesSent.Increment();
            _BytesSent.Add(dataLength);
        }

        protected void RegisterDataReceived(int dataLength)
        {
            var theEvent = this.OnDataReceived;
            if (theEvent != null)
            {
                theEvent(dataLength);
            }
            _MessagesReceived.Increment();
            _BytesReceived.Add(dataLength);
        }

        /// <summary>
        /// A callback to lookup the remote connection info.
        /// </summary>
        /// <returns>The result of the lookup.</returns>
        internal Function1<string, object> GetRemoteConnectionInfo
        {
            get;
            set;
        }

        /// <summary>
        /// Counts the received bytes before the application callback runs, so the stats already
        /// include this message.
        /// </summary>
        protected void RaiseDataBytes(DataBuffer dataBytes)
        {
            RegisterDataReceived(dataBytes.Length);

            var theEvent = this.OnReceive;
            if (theEvent != null)
            {
                theEvent(new DataChannelReceiveArgs()
                {
                    DataBytes = dataBytes
                });
            }
        }

        protected void RaiseDataString(string dataString)
        {
            // A received string is counted by its UTF-8 byte length, matching how sent strings are
            // counted.
            RegisterDataReceived(Utf8.Encode(dataString).Length);

            var theEvent = this.OnReceive;
            if (theEvent != null)
            {
                theEvent(new DataChannelReceiveArgs()
                {
                    DataString = dataString
                });
            }
        }

        /// <summary>
        /// The buffer's length is used as the byte count for stats.
        /// </summary>
        internal void PrepareAndSendMessage(DataBuffer buffer, Promise<object> promise)
        {
            int dataLength = buffer.Length;
            PromisedSendDataBytes(buffer, dataLength, promise);
        }

        internal void PrepareAndSendMessage(string msg, Promise<object> promise)
        {
            int dataLength = Utf8.Encode(msg).Length;
            PromisedSendDataString(msg, dataLength, promise);
        }

        /// <summary>
        /// Gets the data channel info object.
        /// </summary>
        /// <returns>The data channel info object.</returns>
        public DataChannelInfo Info
        {
            get
            {
                // Builds a new info object on each call; changing it does not affect the channel.
                return new DataChannelInfo()
                {
                    Id = Id,
                    Label = Label,
                    Ordered = Ordered,
                    Subprotocol = Subprotocol
                };
            }
        }
    }
}
