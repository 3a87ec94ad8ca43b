/*
 * Reference-counts a pooled byte array: the constructor takes the first retain through Keep, each
 * Keep adds one, and Free hands the buffer to its pool rather than changing the count here.
 * Invalidate detaches and returns the array, after which Keep throws.
 */
using System;

namespace VALMEBEX.IceLink
{
	internal class DataBufferPooled : DataBuffer
	{
		private AtomicInteger _counter;
		private DataBufferPool _pool;

		public int RetainCount
		{
			get
			{
				return _counter.Value;
			}
		}

		public override bool IsPooled
		{
			get
			{
				return true;
			}
		}

		public DataBufferPooled(DataBufferPool pool, byte[] data, int length, bool littleEndian) : base(data, 0, length, littleEndian)
		{
			_pool = pool;
			_counter = new AtomicInteger();
			Keep();
		}

		public byte[] Invalidate()
		{
			byte[] data = InnerData;
			InnerData = null;
			return data;
		}

		public override DataBuffer Keep()
		{
			// A cleared InnerData means Invalidate has already run, so a stale reference cannot
			// retain a buffer whose array was handed back.
			if (InnerData == null)
			{
				throw new Exception("DataBuffer already invalidated.");
			}
			_counter.Increment();
			return this;
		}

		public override DataBuffer Free()
		{
			_pool.ReturnBuffer(this);
			return this;
		}

		public int DecrementRetain()
		{
			return _counter.Decrement();
		}

		public override DataBuffer Subset(int offset, int length)
		{
			return base.Subset(offset, length);
		}
	}
}
