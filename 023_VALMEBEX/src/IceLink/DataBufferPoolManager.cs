using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink {

	/// <summary>
	/// Internally manages pools of DataBuffers to reduce the number of allocations made.
	/// </summary>
	[ComVisible(true)]
	public class DataBufferPoolManager {

		// Align buffer sizes to 128 bytes
		private const int BlockSize = 128;
		private static DataBufferPoolManager _Singleton;

		/// <summary>
		/// Enable or disable recording of buffer pool statistics.
		/// </summary>
		public bool EnableStatistics { get; set; }

		/// <summary>
		/// Gets the current running statistics.
		/// </summary>
		public PoolStatistics Statistics { get; private set; }

		/// <summary>
		/// Gets the singleton instance.
		/// </summary>
		public static DataBufferPoolManager Instance {
			get {
				return _Singleton;
			}
		}

		/// <summary>
		/// Constructs a new buffer pool manager.
		/// </summary>
		public DataBufferPoolManager() {
			_Pools = new Dictionary<string, Stack<byte[]>>();
			EnableStatistics = true;
			Statistics = new PoolStatistics();
		}

		private Dictionary<string, Stack<byte[]>> _Pools;

		static DataBufferPoolManager() {
			_Singleton = new DataBufferPoolManager();
		}

		#region Take

		/// <summary>
		/// Take one buffer from the pool, or a new one if the pool is empty.
		/// </summary>
		public DataBuffer TakeBuffer(int size) {
			return TakeBuffer(size, false);
		}

		private DataBufferPooled AllocateDataBuffer(int requestedSize, int paddedSize, bool littleEndian) {
			var buffer = new DataBufferPooled(new byte[paddedSize], requestedSize, littleEndian);
			if (EnableStatistics) {
				Statistics._totalPoolSize.Add(paddedSize);
			}
			return buffer;
		}

		/// <summary>
		/// Take one buffer from the pool, or a new one if the pool is empty.
		/// </summary>
		public DataBuffer TakeBuffer(int size, bool littleEndian) {
			var paddedSize = PadToBlock(size);
			// Pools are keyed by the padded size as a string. InnerReturn keys by array length,
			// which equals the padded size, so returned arrays land back in the same pool.
			var strSize = paddedSize.ToString();
			DataBufferPooled dataBuffer;
			Stack<byte[]> pool;
			bool poolExists;
			lock (_Pools) {
				poolExists = _Pools.TryGetValue(strSize, out pool);
			}
			if (poolExists) {
				lock (pool) {
					if (pool.Count > 0) {
						dataBuffer = new DataBufferPooled(pool.Pop(), size, littleEndian);
						if (EnableStatistics) {
							Statistics._hits.Increment();
							Statistics._pendingPoolSize.Subtract(dataBuffer.Data.Length);
						}
					}
					else {
						if (EnableStatistics) {
							Statistics._misses.Increment();
						}
						dataBuffer = AllocateDataBuffer(size, paddedSize, littleEndian);
					}
				}
			}
			else {
				if (EnableStatistics) {
					Statistics._misses.Increment();
				}
				dataBuffer = AllocateDataBuffer(size, paddedSize, littleEndian);
			}
			if (EnableStatistics) {
				Statistics._paddingWasted.Add(paddedSize - size);
			}
			// The caller starts with one reference, and ReturnBuffer releases it.
			dataBuffer.Keep();
			return dataBuffer;

		}

		#endregion
		
		#region Return

		/// <summary>
		/// Decrements the reference count of the DataBuffer.  If the reference count reaches zero, the DataBuffer is
		/// returned to the pool.
		/// </summary>
		public void ReturnBuffer(DataBuffer buffer) {
			if (buffer.IsPooled) {
				int retainCount = buffer.ReleaseBuffer();
				if (retainCount == 0) {
					if (buffer.IsSubset) {
						// A subset shares its parent's array, so walk up to the root pooled buffer
						// and return that array.
						while (buffer.IsSubset) {
							buffer = ((DataBufferSubset)buffer).Parent;
						}
					}
					DataBufferPooled dataBufferPooled = (DataBufferPooled)buffer;
					var bufferCleared = dataBufferPooled.Invalidate();
					InnerReturn(bufferCleared);
				}
				else if (retainCount < 0) {
					Log.Warn("Buffer with negative retain count returned to pool.");
				}
			}
		}

		private void InnerReturn(byte[] buffer) {
			var strSize = buffer.Length.ToString();
			Stack<byte[]> pool;
			bool poolExists;
			lock (_Pools) {
				poolExists = _Pools.TryGetValue(strSize, out pool);
			}
			if (poolExists) {
				lock(pool) {
					pool.Push(buffer);
				}
				if (EnableStatistics) {
					Statistics._pendingPoolSize.Add(buffer.Length);
				}
			}
			else {
				lock(_Pools) {
					// Checks again under the lock because another thread may have created this
					// pool in the meantime.
					if (!_Pools.ContainsKey(strSize)) {
						if (EnableStatistics) {
							Statistics._creates.Increment();
						}
						Log.Debug(string.Format("Creating a new DataBuffer pool ({0}).", strSize));
						_Pools.Add(strSize, new Stack<byte[]>());
						Statistics._ActivePools = _Pools.Count;
					}
				}
				// Calls itself once the pool exists, so the array is pushed through the branch
				// that records pending pool size.
				InnerReturn(buffer);
			}
		}

		#endregion

		#region Utilities

		private static int PadToBlock(int size) {
			int whole = size + BlockSize - 1;
			// Rounds up to the next multiple of 128; the mask only works because BlockSize is a
			// power of two. For example, 1 gives 128, 128 gives 128, 129 gives 256 and 0 gives 0.
			return whole - (whole & (BlockSize - 1));
		}

		#endregion

	}

}
