using System;
using System.Linq;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// A data buffer pool.
    /// </summary>
    [ComVisible(true)]
    public class DataBufferPool
    {
        /// <summary>
        /// The <see cref="DataBufferPool"/> singleton instance.
        /// </summary>
        private static DataBufferPool _Singleton;

        /// <summary>
        /// Gets the <see cref="DataBufferPool"/> singleton instance.
        /// </summary>
        public static DataBufferPool Instance
        {
            get { return _Singleton; }
        }

        /// <summary>
        /// Initializes the <see cref="DataBufferPool"/> class.
        /// </summary>
        static DataBufferPool()
        {
            _Singleton = new DataBufferPool();
        }

        /// <summary>
        /// Gets whether data buffer pools are supported.
        /// </summary>
        public static bool IsSupported
        {
            get 
            {
                return true;
            }
        }

        /// <summary>
        /// The logger.
        /// </summary>
        private ILog log = Log.GetLogger("DataBufferPool", LogLevel.Info);

        /// <summary>
        /// Gets or sets the size of each block.
        /// </summary>
        private int _BlockSize = 128;
        /// <summary>
        /// Gets the size of each block.
        /// </summary>
        public int BlockSize { 
            get { return _BlockSize; }
            internal set { _BlockSize = value; }
        }

        /// <summary>
        /// Gets or sets the pools.
        /// </summary>
        private ManagedConcurrentDictionary<int, ManagedConcurrentStack<byte[]>> _Pools
            = new ManagedConcurrentDictionary<int, ManagedConcurrentStack<byte[]>>();

        /// <summary>
        /// Gets or sets whether statistics are enabled.
        /// </summary>
        public bool EnableStatistics { get; set; }

        /// <summary>
        /// Gets whether the pool is disabled.
        /// </summary>
        public bool Disabled { get; set; }

        /// <summary>
        /// Gets the pool statistics.
        /// </summary>
        public PoolStatistics Statistics { get; private set; }

        /// <summary>
        /// Initializes a new instance of the <see cref="DataBufferPool"/> class.
        /// </summary>
        public DataBufferPool()
        {
            EnableStatistics = false;
            Statistics = new PoolStatistics();
        }

        /// <summary>
        /// Takes a buffer from the pool.
        /// </summary>
        public DataBuffer Take(int size)
        {
            return Take(size, false);
        }

        /// <summary>
        /// Takes a buffer from the pool.
        /// </summary>
        public DataBuffer Take(int size, bool littleEndian)
        {
            return Take(size, littleEndian, false);
        }
        
        /// <summary>
        /// Creates the stack.
        /// </summary>
        private ManagedConcurrentStack<byte[]> CreateStack(int size)
        {
            if (EnableStatistics)
            {
                Statistics._creates.Increment();
            }
            return new ManagedConcurrentStack<byte[]>();
        }

        /// <summary>
        /// Takes a buffer from the pool.
        /// </summary>
        public DataBuffer Take(int size, bool littleEndian, bool clearBytes)
        {
            if (Disabled)
            {
                return DataBuffer.Allocate(size, littleEndian);
            }

            // Requests are grouped by padded length, so sizes 1 to 128 all share the 128-byte
            // stack.
            int padded = PadToBlock(size);
            var stack = _Pools.GetOrAdd(padded, new Function1<int, ManagedConcurrentStack<byte[]>>(CreateStack));

            if (EnableStatistics)
            {
                Statistics._paddingWasted.Add(padded - size);
            }

            byte[] bytes = null;
            // A popped array may still hold its previous user's data. New arrays start zeroed, so
            // clearing only matters here.
            if (stack.TryPop(out bytes))
            {
                // clear even if the bytes are indexed the exact size to ensure old data is removed

                if (clearBytes)
                {
                    BitAssistant.Set(bytes, 0, bytes.Length, 0);
                }

                if (EnableStatistics)
                {
                    Statistics._hits.Increment();
                    Statistics._pendingPoolSize.Subtract(bytes.Length);
                }

                return new DataBufferPooled(this, bytes, size, littleEndian);
            }
            else
            {
                if (EnableStatistics)
                {
                    Statistics._misses.Increment();
                    Statistics._totalPoolSize.Add(padded);
                }

                // The new array has the padded length, not the requested one, so its length
                // matches the stack key and it can be pushed back on return.
                return new DataBufferPooled(this, new byte[padded], size, littleEndian);
            }
        }

        /// <summary>
        /// Returns a buffer to the pool.
        /// </summary>
        internal void ReturnBuffer(DataBufferPooled buffer)
        {
            // A disabled pool does not track returns, matching the plain allocation in Take.
            if (!Disabled)
            {
                var retainCount = buffer.DecrementRetain();
                // The array goes back to the stack only when the last holder releases it; earlier
                // releases just lower the count.
                if (retainCount == 0)
                {
                    var bytes = buffer.Invalidate();

                    ManagedConcurrentStack<byte[]> stack = null;
                    // Stacks are keyed by array length, so an array whose length no Take has
                    // padded to has no stack.
                    if (!(_Pools.TryGetValue(bytes.Length, out stack)))
                    {
                        throw new Exception("Cannot return a buffer to the pool that was not taken from the pool.");
                    }
                    else
                    {
                        stack.Push(bytes);

                        if (EnableStatistics)
                        {
                            Statistics._pendingPoolSize.Add(bytes.Length);
                        }
                    }
                }
                else if (retainCount < 0)
                {
                    // Only logged; nothing is pushed, so the array is not pooled twice.
                    log.Warn("Cannot return a buffer to the pool with a negative retain count.");
                }
            }
        }

        /// <summary>
        /// Pads to block.
        /// </summary>
        private int PadToBlock(int size)
        {
            var bs = _BlockSize;
            var value = size + bs - 1;
            // Rounds up to the next multiple of the block size. The mask only works when the block
            // size is a power of two. With 128: size 100 gives 227 - (227 & 127) = 128, size 128
            // stays 128, size 0 gives 0. A size near int.MaxValue overflows the addition.
            return (value - (value & (bs - 1)));
        }
    }
}
