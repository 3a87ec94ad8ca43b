using System;
using System.Collections.Concurrent;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink {
	/// <summary>
	/// Thread dispatch queue.
	/// </summary>
	[ComVisible(true)]
	public class ThreadDispatchQueue<T> : IDispatchQueue<T> where T : class {
		private static ILog _log = Log.GetLogger(typeof(ThreadDispatchQueue<>));

		private ManagedConcurrentQueue<T> _Items = new ManagedConcurrentQueue<T>();
		private ManagedAutoResetEvent _ItemAdded = new ManagedAutoResetEvent();
		private ManagedAutoResetEvent _ThreadExited = new ManagedAutoResetEvent();
		private Action1<T> _Action;
		private ManagedThread _Thread;
		private volatile bool _Completed;

		/// <summary>
		/// Queue count.
		/// </summary>
		public long QueueCount {
			// A snapshot that can be stale as soon as it is read, since the worker dequeues
			// concurrently.
			get { return _Items.Count; }
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="ThreadDispatchQueue{T}"/> class.
		/// </summary>
		/// <param name="action">An action.</param>
		public ThreadDispatchQueue(Action1<T> action) {
			_Action = action;
			_Thread = new ManagedThread(Loop);
			_Thread.Start();
		}

		/// <summary>
		/// Destroys this dispatch queue.
		/// </summary>
		public void Destroy() {
			_Completed = true;
			// Wakes a worker blocked on the event so it sees _Completed and can leave the loop.
			_ItemAdded.Set();
		}

		/// <summary>
		/// Waits for completion of this dispatch queue.
		/// </summary>
		public void WaitForCompletion() {
			// Blocks until the worker has drained the queue and exited; without Destroy first,
			// this never returns.
			_ThreadExited.WaitOne();
		}

		/// <summary>
		/// Enqueues the specified item.
		/// </summary>
		/// <param name="item">The item.</param>
		public void Enqueue(T item) {
			// Items offered after Destroy are dropped without notice.
			if (!_Completed) {
				_Items.Enqueue(item);
				_ItemAdded.Set();
			}
		}

		private void Loop(ManagedThread thread) {
			T item = default(T);

			// Keeps draining after Destroy, so items queued before it still run before the thread
			// exits.
			while (!_Completed || !_Items.IsEmpty) {
				if (_Items.TryDequeue(out item)) {
					try {
						_Action(item);
					}
					catch (Exception ex) {
						_log.Error("Exception thrown processing dispatch queue item.", ex);
					}
				}
				else {
					// An auto-reset event stays set if Set ran before this wait, so an item added
					// between TryDequeue and here is not missed.
					_ItemAdded.WaitOne();
				}
			}
			_ThreadExited.Set();
		}
	}
}
