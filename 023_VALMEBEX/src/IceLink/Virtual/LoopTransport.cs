using System.Collections.Generic;

namespace VALMEBEX.IceLink.Virtual
{
    /// <summary>
    /// Loopback virtual network transport.
    /// </summary>
    internal class LoopTransport : Transport
    {
        /// <summary>
        /// A loopback link never closes; Stop only halts delivery.
        /// </summary>
        public override bool IsClosed
        {
            get { return false; }
        }

        private ManagedCondition _Condition = new ManagedCondition();
        private LinkedList<DataBuffer> _SendBuffer = new LinkedList<DataBuffer>();
        private volatile bool _Active;
        private volatile bool _Stopped = true;
        private ManagedThread _Thread;

        /// <summary>
        /// Starts the loopback transport.
        /// </summary>
        public void Start()
        {
            // Double-checked under the lock so that concurrent Start calls dispatch at most one
            // setup. _Active is set under the lock before dispatching, so a second call made
            // before that work runs fails the checks.
            if (!_Active)
            {
                lock (_Condition)
                {
                    if (!_Active)
                    {
                        _Active = true;
                        _Stopped = false;
                        ManagedThread.Dispatch(() =>
                        {
                            _Thread = new ManagedThread(CaptureLoop);
                            _Thread.Start();
                        });
                    }
                }
            }
        }

        /// <summary>
        /// Stops the loopback transport.
        /// </summary>
        public void Stop()
        {
            // The dispatched work waits until CaptureLoop sets _Stopped, so the loop has exited
            // before that work finishes. Stop itself returns without waiting.
            if (!_Stopped)
            {
                ManagedThread.Dispatch(() =>
                {
                    lock (_Condition)
                    {
                        _Active = false;
                        _Condition.Pulse();
                    }
                    while (!_Stopped)
                    {
                        ManagedThread.Sleep(10);
                    }
                });
            }
        }

        /// <summary>
        /// Occurs when data is received.
        /// </summary>
        public override event Action1<DataBuffer> OnReceive;

        /// <summary>
        /// Sends data.
        /// </summary>
        /// <param name="buffer">Data to send.</param>
        public override void Send(DataBuffer buffer)
        {
            // Appended under the same lock CaptureLoop uses to remove from the list on another
            // thread.
            lock (this._SendBuffer)
            {
                this._SendBuffer.AddLast(buffer);
            }
        }

        private void CaptureLoop(ManagedThread thread)
        {
            while (_Active)
            {
                thread.LoopBegin();
                if (this._SendBuffer.Count > 0)
                {
                    // Buffered data stays queued until a handler is attached, and is then
                    // delivered in FIFO order.
                    Action1<DataBuffer> onReceiveBuffer = this.OnReceive;
                    if (onReceiveBuffer != null)
                    {
                        do
                                {
                                    DataBuffer next;
                                    lock (this._SendBuffer)
                                    {
                                        next = this._SendBuffer.First.Value;
                                    }
                                    onReceiveBuffer(next);
                                    lock (this._SendBuffer)
                                    {
                                        this._SendBuffer.RemoveFirst();
                                    }
                        } while (this._SendBuffer.Count > 0);
                    }
                }
                lock (_Condition)
                {
                    // Rechecked under the lock so a Stop that pulses before this point does not
                    // leave the loop halted for a full wait.
                    if (_Active)
                    {
                        _Condition.Halt(1);
                    }
                }
                thread.LoopEnd();
            }
            // Stop's polling loop depends on this flag to learn that the thread has exited.
            _Stopped = true;
        }
    }
}
