/*
 * Wraps another transport and, for the chosen direction, drops or delays packets, either at random
 * by percentage or for every Nth packet. Outgoing packets pass through Send to
 * InnerTransport.Send. Incoming packets arrive from the inner transport's OnReceive in Receive and
 * are raised again through this class's own OnReceive. A delayed packet is queued with the time it
 * becomes ready, and two loops started by Start release queued packets once that time has passed.
 * Stop clears the loop flags and pulses the shared condition so that both loops can exit.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;

namespace VALMEBEX.IceLink.Virtual
{
    /// <summary>
    /// Class for randomizing DataBuffer's and wrapping a Transport class.
    /// </summary>
    internal class RandomizerTransport : Transport
    {
        /// <summary>
        /// -1 and 0 both switch off dropping by count, since ShouldDropPacket acts only on values
        /// above 0. The setter turns anything below -1 into -1.
        /// </summary>
        private int _DropNthPacket = -1;
        private int _DelayNthPacket;
        private int _DropPacketProbability;
        private int _DelayPacketProbability;
        private int _DelayPacketMaximum;
        /// <summary>
        /// Running counts that start at 0 and are incremented before each check, so the first
        /// packet is number 1 in the every-Nth rule. They are only counted here and never reset.
        /// </summary>
        private long _PacketsSent;
        private long _PacketsReceived;
        private StreamDirection _DirectionToRandomize = StreamDirection.SendReceive;
        /// <summary>
        /// Used as the lock for Start and Stop, and as the wait handle that both loops halt on
        /// between passes. Stop pulses it to wake them.
        /// </summary>
        private ManagedCondition _Condition = new ManagedCondition();
        /// <summary>
        /// Each list holds packets in the order they arrived, each tagged with its ready time in
        /// DateTime ticks. The send loop and the receive loop each remove entries from the head of
        /// their own list.
        /// </summary>
        private LinkedList<DelayedBuffer> _SendBuffer = new LinkedList<DelayedBuffer>();
        private LinkedList<DelayedBuffer> _ReceiveBuffer = new LinkedList<DelayedBuffer>();
        /// <summary>
        /// Volatile because the loops read these flags on their own threads while Start and Stop
        /// change them from other threads.
        /// </summary>
        private volatile bool _Sending;
        private volatile bool _Receiving;
        private volatile bool _SendingStopped = true;
        private volatile bool _ReceivingStopped = true;
        private ManagedThread _Thread;

        private Randomizer Randomizer = new Randomizer();

        /// <summary>
        /// Gets or sets the packet frequency to drop.
        /// </summary>
        public int DropNthPacket
        {
            get { return _DropNthPacket; }
            // Values below -1 are raised to -1. For example, 5 drops packets 5, 10, 15 and so on,
            // but only while DropPacketProbability is 0.
            set { _DropNthPacket = MathAssistant.Max(value, -1); }
        }

        /// <summary>
        /// Gets or sets the packet frequency to delay.
        /// </summary>
        public int DelayNthPacket
        {
            get { return _DelayNthPacket; }
            // A positive value also makes GetPacketDelay return the full DelayPacketMaximum rather
            // than a random delay.
            set { _DelayNthPacket = MathAssistant.Max(value, 0); }
        }

        /// <summary>
        /// Gets or sets the probability (1 - 100) of dropping a packet.
        /// </summary>
        public int DropPacketProbability
        {
            get { return _DropPacketProbability; }
            // Clamped to 0..100. When this is above 0 it takes precedence, and DropNthPacket is
            // ignored.
            set { _DropPacketProbability = MathAssistant.Max(MathAssistant.Min(value, 100), 0); }
        }

        /// <summary>
        /// Gets or sets the probability (1 - 100) of delaying a packet.
        /// </summary>
        public int DelayPacketProbability
        {
            get { return _DelayPacketProbability; }
            set { _DelayPacketProbability = MathAssistant.Max(MathAssistant.Min(value, 100), 0); }
        }

        /// <summary>
        /// Gets or sets the maximum delay time in milliseconds.
        /// </summary>
        public int DelayPacketMaximum
        {
            get { return _DelayPacketMaximum; }
            set { _DelayPacketMaximum = MathAssistant.Max(value, 0); }
        }

        /// <summary>
        /// Gets or sets the <see cref="StreamDirection"/> to randomize.
        /// </summary>
        public StreamDirection DirectionToRandomize
        {
            get { return _DirectionToRandomize; }
            set { _DirectionToRandomize = value; }
        }

        /// <summary>
        /// Gets the inner transport.
        /// </summary>
        public Transport InnerTransport { get; private set; }

        public override bool IsClosed
        {
            get { return false; }
        }

        /// <summary>
        /// Constructs a randomizer transport based on an input transport.
        /// </summary>
        /// <param name="innerTransport">Input virtual transport to receive from.</param>
        public RandomizerTransport(Transport innerTransport)
        {
            this.InnerTransport = innerTransport;
            // Incoming traffic from the inner transport enters this class here, so OnReceive
            // subscribers see it only after it has been randomized.
            innerTransport.OnReceive += Receive;
        }

        /// <summary>
        /// Starts sending/receiving.
        /// </summary>
        public void Start()
        {
            // Checked again under the lock so that concurrent callers start at most one pair of
            // loops. Both threads are created in dispatched work, and each of them assigns
            // _Thread.
            if (!_Sending && !_Receiving)
            {
                lock (_Condition)
                {
                    if (!_Sending && !_Receiving)
                    {
                        _Sending = true;
                        _SendingStopped = false;
                        _Receiving = true;
                        _ReceivingStopped = false;
                        ManagedThread.Dispatch(() =>
                        {
                            _Thread = new ManagedThread(SenderLoop);
                            _Thread.Start();
                        });

                        ManagedThread.Dispatch(() =>
                        {
                            _Thread = new ManagedThread(ReceiverLoop);
                            _Thread.Start();
                        });
                    }
                }
            }
        }

        /// <summary>
        /// Stops sending/receiving.
        /// </summary>
        public void Stop()
        {
            // The wait runs in dispatched work, so Stop returns without waiting for the loops to
            // end.
            if (!_SendingStopped)
            {
                ManagedThread.Dispatch(() =>
                {
                    lock (_Condition)
                    {
                        _Sending = false;
                        _Receiving = false;
                        _Condition.Pulse();
                    }
                    while (!_SendingStopped && !_ReceivingStopped)
                    {
                        ManagedThread.Sleep(10);
                    }
                });
            }
        }

        /// <summary>
        /// Provides data to the randomizer to be randomized.
        /// </summary>
        /// <param name="buffer">DataBuffer to be sent to the randomizer.</param>
        public void Receive(DataBuffer buffer)
        {
            // Counted even when there is no subscriber and the packet is discarded, so the
            // every-Nth sequence counts every incoming packet.
            _PacketsReceived++;
            Action1<DataBuffer> onReceiveBuffer = this.OnReceive;
            if (onReceiveBuffer != null)
            {
                if (DirectionToRandomize == StreamDirection.ReceiveOnly || DirectionToRandomize == StreamDirection.SendReceive)
                {
                    if (!ShouldDropPacket(_PacketsReceived))
                    {
                        
                        Int64 time = DateTime.UtcNow.Ticks;
                        // For example, with DelayPacketMaximum 200 and DelayNthPacket 0, the
                        // packet becomes ready 1 + Randomizer.Next(0, 200) milliseconds after
                        // time.
                        if (!ShouldDelayPacket(_PacketsReceived))
                        {
                            onReceiveBuffer(buffer);
                        }
                        else
                        {
                            // AddLast puts the newest delayed packet at the tail, and
                            // ReceiverLoop drains from the head. Delayed packets therefore come
                            // out oldest-first.
                            lock (this._ReceiveBuffer)
                            {
                                this._ReceiveBuffer.AddLast(new DelayedBuffer(buffer, time + GetPacketDelay() * Constants.TicksPerMillisecond));
                            }
                        }
                    }
                }
                else
                {
                    onReceiveBuffer(buffer);
                }
            }
        }

        /// <summary>
        /// Occurs when data is received.
        /// </summary>
        public override event Action1<DataBuffer> OnReceive;

        /// <summary>
        /// Sends data after it is randomized.
        /// </summary>
        /// <param name="buffer">Data to send.</param>
        public override void Send(DataBuffer buffer)
        {
            this._PacketsSent++;
            if (DirectionToRandomize == StreamDirection.SendOnly || DirectionToRandomize == StreamDirection.SendReceive)
            {
                if (!ShouldDropPacket(_PacketsSent))
                {

                    Int64 time = DateTime.UtcNow.Ticks;
                    if (!ShouldDelayPacket(_PacketsSent))
                    {
                        this.InnerTransport.Send(buffer);
                    }
                    else
                    {
                        // Same tail insertion as on receive. SenderLoop stops at the first entry
                        // that is not ready, so a newer entry that is ready can wait behind it.
                        lock (this._SendBuffer)
                        {
                            this._SendBuffer.AddLast(new DelayedBuffer(buffer, time + GetPacketDelay() * Constants.TicksPerMillisecond));
                        }
                    }
                }
                else
                {
                    Log.Debug("Randomizer dropping packet.");
                }
            }
            else
            {
                this.InnerTransport.Send(buffer);
            }
        }

        /// <summary>
        /// The percentage rule wins whenever it is set. With a probability of 30, a packet is
        /// dropped when the draw from Next(0, 100) is below 30. The every-Nth rule is used only
        /// when the probability is 0.
        /// </summary>
        private bool ShouldDropPacket(long packetCount)
        {
            if(DropPacketProbability > 0)
            {
                int rand = Randomizer.Next(0, 100);
                return (this._DropPacketProbability > rand);
            }
            else if(DropNthPacket > 0)
            {
                if(packetCount % DropNthPacket == 0)
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Uses the same precedence as ShouldDropPacket, with the delay settings. Drop is checked
        /// first, so a packet that is dropped is never delayed.
        /// </summary>
        private bool ShouldDelayPacket(long packetCount)
        {
            if (DelayPacketProbability > 0)
            {
                int rand = Randomizer.Next(0, 100);
                return (this._DelayPacketProbability > rand);
            }
            else if (DelayNthPacket > 0)
            {
                if (packetCount % DelayNthPacket == 0)
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// In every-Nth mode the delay is always exactly the maximum. Otherwise a random delay is
        /// added to 1, so a delayed packet waits at least 1 ms even when DelayPacketMaximum is 0.
        /// </summary>
        private int GetPacketDelay()
        {
            if (DelayNthPacket > 0)
            {
                return _DelayPacketMaximum;
            }
            return 1 + Randomizer.Next(0, _DelayPacketMaximum);
        }

        private void SenderLoop(ManagedThread thread)
        {
            while (_Sending)
            {
                thread.LoopBegin();
                // The count is read without the lock as a quick check. The list is read and
                // changed only inside the lock below.
                if (this._SendBuffer.Count > 0)
                {
                    lock (this._SendBuffer)
                    {
                        for (int i = 0; i < this._SendBuffer.Count; i++)
                        {
                            Int64 time = DateTime.UtcNow.Ticks;
                            // Only the head is examined. Because entries are released strictly in
                            // arrival order, a ready packet behind one that is not ready waits for
                            // a later pass.
                            if (!this._SendBuffer.First.Value.IsReady(time))
                            {
                                break;
                            }

                            this.InnerTransport.Send(this._SendBuffer.First.Value.Buffer);
                            this._SendBuffer.RemoveFirst();

                        }
                    }
                }
                // Halt is skipped once _Sending is false, so the loop falls through to its exit
                // instead of waiting after Stop.
                lock (_Condition)
                {
                    if (_Sending)
                    {
                        _Condition.Halt(1);
                    }
                }
                thread.LoopEnd();
            }
            // Set only after the loop has exited, so Stop can poll this flag to know that this
            // thread is finished.
            _SendingStopped = true;
        }

        private void ReceiverLoop(ManagedThread thread)
        {
            while (_Receiving)
            {
                thread.LoopBegin();
                if (this._ReceiveBuffer.Count > 0)
                {
                    // With no subscriber, queued packets stay in the list until one is attached.
                    Action1<DataBuffer> onReceiveBuffer = this.OnReceive;
                    if (onReceiveBuffer != null)
                    {
                        lock (this._ReceiveBuffer)
                        {
                            for (int i = 0; i < this._ReceiveBuffer.Count; i++)
                            {
                                Int64 time = DateTime.UtcNow.Ticks;
                                if (!this._ReceiveBuffer.First.Value.IsReady(time))
                                {
                                    break;
                                }

                                // The handler is invoked while the _ReceiveBuffer lock is held, so
                                // a Receive call on another thread that tries to queue a delayed
                                // packet blocks until the handler returns.
                                onReceiveBuffer(this._ReceiveBuffer.First.Value.Buffer);
                                this._ReceiveBuffer.RemoveFirst();
                            }
                        }
                    }
                }
                lock (_Condition)
                {
                    if (_Receiving)
                    {
                        _Condition.Halt(1);
                    }
                }
                thread.LoopEnd();
            }
            // Set only after the loop has exited, so Stop can poll this flag to know that this
            // thread is finished.
            _ReceivingStopped = true;
        }
    }
}
