using System;

namespace VALMEBEX.IceLink
{

	/// <summary>
	/// An object returned by the Pool class containing various pool statistics.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public class PoolStatistics
	{

		/// <summary>
		/// These are internal counters updated by the pool; this class only reads them.
		/// </summary>
		internal AtomicInteger _hits, _misses, _creates;
		internal AtomicInteger _paddingWasted, _totalPoolSize, _pendingPoolSize;

		/// <summary>
		/// The total pool size.
		/// </summary>
		public int TotalPoolSize
		{
			get
			{
				return _totalPoolSize.Value;
			}
		}

		/// <summary>
		///	 The size available for batching.
		/// </summary>
		public int PendingPoolSize
		{
			get
			{
				return _pendingPoolSize.Value;
			}
		}

		/// <summary>
		///	 Bytes wasted on padding.
		/// </summary>
		public int PaddingWasted
		{
			get
			{
				return _paddingWasted.Value;
			}
		}

		/// <summary>
		///	 The number of active pools.
		/// </summary>
		public int ActivePools
		{
			get
			{
				// Reads the same counter as TotalPools, so active pools are never counted apart
				// from creates.
				return _creates.Value;
			}
		}

		/// <summary>
		/// The percentage of times a buffer was requested and found.
		/// </summary>
		public double HitPercentage
		{
			get
			{
				// With no calls yet, TotalCalls is 0 and the double division gives NaN.
				return (((double)_hits.Value / (double)TotalCalls) * 100);
			}
		}

		/// <summary>
		/// The percentage of times a buffer was requested but not found.
		/// </summary>
		public double MissPercentage
		{
			get
			{
				// Misses that led to a create are taken out. For example, 10 misses with 4 creates
				// out of 20 calls gives 30%.
				return (((double)(_misses.Value - _creates.Value) / (double)TotalCalls) * 100);
			}
		}

		/// <summary>
		///	 The total number of pools that have been created.
		/// </summary>
		public int TotalPools
		{
			get
			{
				return _creates.Value;
			}
		}

		/// <summary>
		///	 The total number of pool requests that have been mode.
		/// </summary>
		public int TotalCalls
		{
			get
			{
				// Hits and misses are read separately, so under concurrent updates the sum may not
				// match a single moment.
				return _hits.Value + _misses.Value;
			}
		}
		 
		/// <summary>
		/// Constructs an instance.
		/// </summary>
		internal PoolStatistics()
		{
			_hits = new AtomicInteger();
			_misses = new AtomicInteger();
			_creates = new AtomicInteger();
			_paddingWasted = new AtomicInteger();
			_totalPoolSize = new AtomicInteger();
			_pendingPoolSize = new AtomicInteger();
		}

		public override string ToString()
		{
			return String.Format("Hits: {0}, Misses: {1}, TotalPools: {2}, ActivePools: {3}, PendingSize: {4}, TotalSize:{5}, WastedPadding: {6}",
				HitPercentage.ToString(), MissPercentage.ToString(), TotalPools.ToString(), ActivePools.ToString(),
				PendingPoolSize.ToString(), TotalPoolSize.ToString(), PaddingWasted.ToString());
		}

	}

}
