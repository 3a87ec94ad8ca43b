/*
 * Runs queued items one at a time, passing each to either an action or a function whose future is
 * waited on. Enqueue adds the item under a lock on _condition and, if no drain loop is running,
 * sets _active and starts one through ManagedThread.Dispatch. That loop takes pending items in
 * batches, processes each outside the lock, and clears _active once it finds the list empty. It
 * then signals _resetEvent so WaitForDrain can recheck QueueCount.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// A dispatch queue.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class DispatchQueue<T> : IDispatchQueue<T>
    {
        private static ILog _log = Log.GetLogger(typeof(DispatchQueue<>));

        private List<T> _items = new List<T>();
        private ManagedCondition _condition = new ManagedCondition();
        private bool _active;

        /// <summary>
        /// Incremented in Enqueue before the item is listed and decremented as each item starts, so
        /// it counts items not yet started; WaitForDrain polls it.
        /// </summary>
        private AtomicLong _queueCount;
        /// <summary>
        /// Gets the QueueCount.
        /// </summary>
        public long QueueCount { get { return _queueCount.Value; } }

        private Action1<T> _action;
        private Function1<T, Future<object>> _funcPromise;
        private ManagedAutoReleasePool _pool;
        private ManagedAutoReleasePool _nestedPool;
        private ManagedAutoResetEvent _resetEvent;

        /// <summary>
        /// Creates a new instance of the <see cref="DispatchQueue{T}" /> class.
        /// </summary>
        /// <param name="action">The action.</param>
        public DispatchQueue(Action1<T> action)
            : this()
        {
            _action = action;
        }

        /// <summary>
        /// Creates a new instance of the <see cref="DispatchQueue{T}" /> class.
        /// </summary>
        /// <param name="func">The function.</param>
        public DispatchQueue(Function1<T, Future<object>> func)
            : this()
        {
            _funcPromise = func;
        }

        private DispatchQueue()
        {
            _queueCount = new AtomicLong();
            _resetEvent = new ManagedAutoResetEvent();
            _pool = new ManagedAutoReleasePool();
            _nestedPool = new ManagedAutoReleasePool();
        }

        /// <summary>
        /// Waits for the dispatch queue to drain.
        /// </summary>
        public void WaitForDrain()
        {
            while (QueueCount > 0)
            {
                _resetEvent.WaitOne();
            }
        }

        /// <summary>
        /// Enqueues an item.
        /// </summary>
        /// <param name="item">The item.</param>
        public void Enqueue(T item)
        {
            var dispatch = false;
            _queueCount.Increment();
            lock (_condition)
            {
                _items.Add(item);

                // Only one drain loop runs at a time: an enqueue into an idle queue starts it,
                // while later enqueues just append while _active is true.
                if (!_active)
                {
                    _active = true;
                    dispatch = true;
                }
            }

            if (dispatch)
            {
                Dispatch();
            }
        }

        /// <summary>
        /// Destroys this instance.
        /// </summary>
        public void Destroy()
        {
        }

        private void Dispatch()
        {
            ManagedThread.Dispatch(() =>
            {
                var loop = true;
                while (loop)
                {
                    _pool.LoopBegin();

                    List<T> items = null;
                    lock (_condition)
                    {
                        if (_items.Count > 0)
                        {
                            // Swaps in a fresh list so Enqueue can keep appending under the lock
                            // while this batch runs outside it; with three pending items, all
                            // three run before the lock is taken again.
                            items = _items;
                            _items = new List<T>();
                        }
                        else
                        {
                            // Cleared under the same lock Enqueue checks, so an item added after
                            // this point sees _active false and starts a new loop.
                            _active = false;
                            loop = false;
                            continue;
                        }
                    }

                    foreach (var item in items)
                    {
                        _queueCount.Decrement();
                        _nestedPool.LoopBegin();

                        try
                        {
                            if (_action != null)
                            {
                                _action(item);
                            }
                            else
                            {
                                // With no action set, the function is used and its future is
                                // waited on, so the next item starts only after this one
                                // completes.
                                _funcPromise(item).WaitForPromise();
                            }
                        }
                        catch (Exception e)
                        {
                            // Logging and swallowing the exception keeps one failing item from
                            // stopping the rest of the batch or leaving _active set.
                            _log.Error("Uncaught exception from dispatch queue task.", e);
                        }

                        _nestedPool.LoopEnd();
                    }

                    _pool.LoopEnd();
                }

                // Wakes WaitForDrain, which rechecks QueueCount and waits again if more items
                // arrived.
                _resetEvent.Set();
            });
        }
    }
}
