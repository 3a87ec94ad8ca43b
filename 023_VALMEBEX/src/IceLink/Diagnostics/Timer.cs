namespace VALMEBEX.IceLink.Diagnostics
{
	/// <summary>
	/// A timer of the difference in time that an event lasted.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]  
	public class DurationTimer : VALMEBEX.IceLink.Diagnostics.Timer
	{
		private System.Collections.Generic.LinkedList<Unit<long>> _beginSamples;
		private System.Collections.Generic.LinkedList<Unit<long>> _endSamples;
		private double _min;
		private double _max;
		private double _avg;
		private int _averageCount;

		/// <summary>Has any data to report.</summary>
		public override bool HasData
		{
			get
			{
				// HasData is true once any sample has been reported, or while begin marks are
				// waiting.
				return _min != -1 || _beginSamples.Count > 0;
			}
		}

		internal DurationTimer(string tag)
			: base(tag)
		{
			_beginSamples = new System.Collections.Generic.LinkedList<Unit<long>>();
			_endSamples = new System.Collections.Generic.LinkedList<Unit<long>>();
			_max = -1;
			_min = -1;
			_avg = 0;
			_averageCount = 0;
		}

		/// <summary>Mark the beginning of a sample</summary>
		public void BeginSample()
		{
		    if (VALMEBEX.IceLink.Diagnostics.Timers.Enabled)
			{
				lock (_beginSamples)
				{
					_beginSamples.AddLast(new Unit<long>(this.Watch.ElapsedMilliseconds));
				}
			}
		}

		/// <summary>Mark the end of a sample</summary>
		public void EndSample()
		{
		    if (VALMEBEX.IceLink.Diagnostics.Timers.Enabled)
			{
				lock (_endSamples)
				{
					_endSamples.AddLast(new Unit<long>(this.Watch.ElapsedMilliseconds));
				}
			}
		}

		/// <summary>Get diagnostics statistics</summary>
		public override string GetStats()
		{
			// Begin and end marks are paired in order, so each end must follow its own begin; a
			// begin without an end stays queued for the next report.
			int sampleCount = _endSamples.Count;
			double avg = 0;
			if (sampleCount > 0)
			{
				lock (_endSamples)
				{
					lock (_beginSamples)
					{
						for (int i = 0; i < sampleCount; i++)
						{
							long begin = 0;

							begin = _beginSamples.First.Value.Item;
							_beginSamples.RemoveFirst();
							long end = _endSamples.First.Value.Item;
							_endSamples.RemoveFirst();

							long delta = end - begin;

							// -1 means "no value yet", so the first delta sets both min and max.
							_min = _min == -1 ? delta : VALMEBEX.IceLink.MathAssistant.Min(_min, delta);
							_max = _max == -1 ? delta : VALMEBEX.IceLink.MathAssistant.Max(_max, delta);
							// avg is the running mean for this report only, e.g. deltas 10 and 20
							// give 10 then 15.
							avg = avg + (delta - avg) / (i + 1);
							// _avg averages the per-step running means across reports, not the raw
							// deltas.
							_avg = _avg + (avg - _avg) / ++_averageCount;
						}
					}
				}
			}
			string avgString = sampleCount == 0 ? "No Samples" : avg.ToString();
			return string.Format("{0}:\n\tInstant Avg: {1}ms\n\tMin: {2}ms\n\tMax: {3}ms\n\tAvg: {4}ms", Tag, avgString, _min.ToString(), _max.ToString(), _avg.ToString());
		}
	}

	/// <summary>
	/// A timer to track the frequency that an event is happening.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]  
	public class RateTimer : VALMEBEX.IceLink.Diagnostics.Timer
	{
		private long _lastWatchTick;
		private bool _hasData;
		private VALMEBEX.IceLink.AtomicLong _counter;
		private double _min;
		private double _max;
		private double _avg;
		private int _averageCount;

		/// <summary>Has any data to report.</summary>
		public override bool HasData
		{
			get
			{
				return _hasData;
			}
		}

		internal RateTimer(string tag)
			: base(tag)
		{
			_counter = new VALMEBEX.IceLink.AtomicLong();
			_lastWatchTick = 0;
			_min = -1;
			_max = -1;
			_avg = 0;
			_averageCount = 0;
		}

		/// <summary>Marks a tick on the Timer</summary>
		public void AddTick()
		{
		    if (VALMEBEX.IceLink.Diagnostics.Timers.Enabled)
			{
				_hasData = true;
				_counter.Increment();
			}
		}

		/// <summary>Gets the Diagnostics data for the Timer</summary>
		public override string GetStats()
		{
			long watchTick = this.Watch.ElapsedMilliseconds;
			long count = _counter.Value;
			// Only the counted ticks are subtracted, so ticks added during this call stay for the
			// next report.
			_counter.Subtract(count);
			long deltaWatchTick = watchTick - _lastWatchTick;
			_lastWatchTick = watchTick;
			double seconds = deltaWatchTick / 1000.0;
			// The rate is ticks per elapsed second since the last report, e.g. 50 ticks over
			// 2000ms is 25 Hz.
			double hertz = ((double)count) / seconds;

			_min = _min == -1 ? hertz : VALMEBEX.IceLink.MathAssistant.Min(_min, hertz);
			_max = _max == -1 ? hertz : VALMEBEX.IceLink.MathAssistant.Max(_max, hertz);
			_avg = _avg + (hertz - _avg) / ++_averageCount;

			return string.Format("{0}:\n\tInstant: {1}hz\n\tMin: {2}hz\n\tMax: {3}hz\n\tAvg: {4}hz", Tag, hertz.ToString(), _min.ToString(), _max.ToString(), _avg.ToString());
		}
	}

	/// <summary>
	/// A timer interface that abstracts out shared logic between Rate and Duration Timers
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]  
	public abstract class Timer
	{
		/// <summary>Has any data to report</summary>
		public abstract bool HasData { get; }
		/// <summary>Get Statistics for creating a Timer Diagnostics tick</summary>
		public abstract string GetStats();

		protected VALMEBEX.IceLink.ManagedStopwatch Watch { get; private set; }
		/// <summary>Get the tag of the Timer</summary>
		public string Tag { get; private set; }
		internal Timer(string tag)
		{
			this.Tag = tag;
			this.Watch = new VALMEBEX.IceLink.ManagedStopwatch();
			// The stopwatch starts at construction, so the first report measures from creation.
			Watch.Start();
		}

		/// <summary>
		/// Destroy the Timer
		/// </summary>
		public void Destroy()
		{
			this.Watch.Stop();
			// Stops timing and removes the timer from Timers.
			VALMEBEX.IceLink.Diagnostics.Timers.RemoveTimer(this);
		}
	}
}
