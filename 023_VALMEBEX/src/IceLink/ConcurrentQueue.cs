using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// Provides a simple concurrent queue. Until the .NET 4
	/// version of this class is globally distributed,
	/// this version exists for cross-framework support.
	/// </summary>
	/// <threadsafety static="true" instance="true" />
	/// <module name="System" />
	[ComVisible(true)]
	public class ConcurrentQueue<T>
	{
		private List<T> backingData;
		
		/// <summary>
		/// Gets the count.
		/// </summary>
		/// <module name="System" />
		public int Count
		{
			// Count reads the list without taking the lock.
			get { return backingData.Count; }
		}

		/// <summary>
		/// Gets whether or not the queue is empty.
		/// </summary>
		/// <module name="System" />
		public bool IsEmpty
		{
			get { return (Count == 0); }
		}

		/// <summary>
		/// Initializes an instance of the
		/// <see cref="ConcurrentQueue" />
		/// class.
		/// </summary>
		/// <module name="System" />
		public ConcurrentQueue()
		{
			this.backingData = new List<T>();
		}
		
		/// <summary>
		/// Enqueues an item.
		/// </summary>
		/// <param name="item">Item to enqueue.</param>
		/// <module name="System" />
		public void Enqueue(T item)
		{
			// The list itself is used as the lock object, so any outside code that locked on it
			// would block every queue operation.
			lock (backingData)
			{
				backingData.Add(item);
			}
		}

		/// <summary>
		/// Dequeues an item.
		/// </summary>
		/// <param name="item">Item to dequeue.</param>
		/// <returns>True if dequeued; false otherwise.</returns>
		/// <module name="System" />
		public bool TryDequeue(out T item)
		{
			lock (backingData)
			{
				if (IsEmpty)
				{
					item = default(T);
					return false;
				}
				else
				{
					item = backingData[0];
					// Removing at index 0 shifts the remaining items, so each dequeue costs time
					// proportional to the queue's length.
					backingData.RemoveAt(0);
					return true;
				}
			}
		}

		/// <summary>
		/// Peeks an item.
		/// </summary>
		/// <param name="item">Item to peek.</param>
		/// <returns>True if peeked; false otherwise.</returns>
		/// <module name="System" />
		public bool TryPeek(out T item)
		{
			lock (backingData)
			{
				if (IsEmpty)
				{
					item = default(T);
					return false;
				}
				else
				{
					item = backingData[0];
					return true;
				}
			}
		}
	}
}
