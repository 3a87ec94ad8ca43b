namespace VALMEBEX.IceLink
{
	/// <summary>
	/// Defines a managed timer.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public class ManagedTimer
	{
		private ManagedThread _Thread;
		private volatile bool _RequestCancel;
		private Action0 _Callback;
		/// <summary>
		/// Whether the timer loop is running and has not been stopped.
		/// </summary>
		public bool Running
		{
			get;
			private set;
		}
		/// <summary>
		/// Whether the timer loop is within a tick.
		/// </summary>
		public bool InTick
		{
			get;
			private set;
		}
		/// <summary>
		/// The interval of the timer.
		/// </summary>
		public int Interval
		{
			get;
			private set;
		}
		private object _Lock = new object();
		/// <summary>
		/// Initializes a new instance of the <see cref="ManagedTimer" /> class.
		/// </summary>
		/// <param name="interval">The timer interval in milliseconds.</param>
		/// <param name="callback">The callback.</param>
		public ManagedTimer(int interval, Action0 callback)
		{
			// Ensure valid callback.
			if (callback == null)
			{
				throw new System.Exception("Callback cannot be null.");
			}

			// Set properties.
			Interval = interval;
			_Callback = callback;
		}
		/// <summary>
		/// Starts the timer.
		/// </summary>
		/// <returns>Whether the start operation was successful.</returns>
		public bool Start()
		{
			lock (_Lock)
			{
				// Reset cancel flag.
				_RequestCancel = false;

				// Ignore duplicate start calls.
				if (Running)
				{
					return false;
				}

				// Flip running flag.
				Running = true;

				// Create the loop thread object.
				_Thread = new ManagedThread(InnerLoop);
				_Thread.Start();

				return true;
			}
		}
		/// <summary>
		/// Stops the timer and waits for it to stop.
		/// </summary>
		/// <returns>Whether the stop was successful.</returns>
		public bool Stop()
		{
			return Stop(true);
		}
		/// <summary>
		/// Stops the timer
		/// </summary>
		/// <param name="waitForStop">Whether to wait for the timer to stop.</param>
		/// <returns>Whether the stop was successful.</returns>
		public bool Stop(bool waitForStop)
		{
			lock (_Lock)
			{
				// Ignore duplicate stop calls.
				if (!Running)
				{
					return false;
				}

				// Request cancel.
				_RequestCancel = true;
			}

			// Check whether to wait for stop.
			if (waitForStop)
			{
				// Go until stopped.
				bool stopped = false;
				// Polls every 10 ms instead of joining the thread. A Start that clears
				// _RequestCancel also ends the wait.
				while (true)
				{
					lock (_Lock)
					{
						// Stopped once the loop has exited or the cancel request was withdrawn.
						stopped = !Running || !_RequestCancel;
					}
					if (stopped)
					{
						break;
					}
					ManagedThread.Sleep(10);
				}
			}

			return true;
		}
		/// <summary>
		/// Stops the timer asynchronously.
		/// </summary>
		public Future<object> StopAsync()
		{
			// Create a promise.
			var promise = new Promise<object>();

			try
			{
				// Stop asynchronously.
				DoStopAsync(promise);
			}
			catch (System.Exception ex)
			{
				// Reject with the error.
				promise.Reject(ex);
			}

			// Return the future.
			return promise;
		}
		/// <summary>
		/// Changes the interval.
		/// </summary>
		/// <param name="newInterval">The new interval in milliseconds.</param>
		public void ChangeInterval(int newInterval)
		{
			lock (_Lock)
			{
				// Set the interval.
				Interval = newInterval;
			}
		}
		private void DoStopAsync(Promise<object> promise)
		{
			// Runs the blocking Stop on a dispatched thread, so the caller's thread never waits.
			ManagedThread.Dispatch(() =>
			{
				// Stop.
				Stop(true);

				// Resolve the promise.
				promise.Resolve(null);
			});
		}
		private void InnerLoop(ManagedThread thread)
		{
			// Go until cancel is requested.
			var timer = new ManagedStopwatch();
			// Total of interval milliseconds already credited to ticks. Firing stays anchored to
			// the start time, so it does not drift. For example, with interval 100 and 350 ms
			// elapsed, three ticks fire and msdelta becomes 50.
			long totalms = 0;
			timer.Start();
			while (true)
			{
				// Start the loop.
				thread.LoopBegin();

				// Get the interval.
				int interval = Interval;

				// Ticks?
				int msdelta = (int)(timer.ElapsedMilliseconds - totalms);
				if (msdelta >= interval)
				{
					// Go until enough ticks have passed. This means that if the clock is delayed, a bunch of ticks get fired to catch up to the correct time.
					while (msdelta >= interval)
					{
						// Cancel check.
						if (_RequestCancel)
						{
							lock (_Lock)
							{
								// Double check.
								if (_RequestCancel)
								{
									// Flip running flag.
									Running = false;

									// Bail.
									break;
								}
							}
						}

						// Do it.
						InTick = true;
						try
						{
							_Callback();
						}
						catch (System.Exception ex)
						{
							_log.Error("Unhandled error during timer callback.", ex);
						}
						InTick = false;

						// Add.
						totalms += interval;

						// Delta.
						msdelta = (int)(timer.ElapsedMilliseconds - totalms);
					}
				}

				// Check cancel.
				if (_RequestCancel)
				{
					lock (_Lock)
					{
						// Double check.
						if (_RequestCancel)
						{
							// Flip running flag.
							Running = false;

							// Bail.
							break;
						}
					}
				}

				// Sleep delta.
				int sleep = interval - msdelta;
				// Long waits sleep the whole remaining time. Short ones sleep 1 ms at a time to
				// keep firing precise.
				if (sleep > 50)
				{
					ManagedThread.Sleep(sleep);
				}
				else if (sleep > 0)
				{
					ManagedThread.Sleep(1);
				}

				// End the loop.
				thread.LoopEnd();
			}
		}
		/// <summary>
		/// Gets what the interval should be such that the timer ticks per second times.
		/// </summary>
		/// <param name="timesPerSecond">The target ticks per second.</param>
		/// <returns>The interval in milliseconds.</returns>
		public static int PerSecondInterval(double timesPerSecond)
		{
			// For example, 30 per second gives 33 ms, truncated. Zero gives infinity, whose int
			// cast is undefined.
			return (int)(1000d / timesPerSecond);
		}
		private static ILog _log = Log.GetLogger(typeof(ManagedTimer));
	}
}
