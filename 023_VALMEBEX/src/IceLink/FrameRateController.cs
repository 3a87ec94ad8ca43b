/*
 * Forwards video frames at no more than the pipe's target frame rate: a frame passes only when the
 * smoothed time since the last forwarded frame reaches one frame duration. The smoothing context
 * is built on first use and discarded on every rate change.
 */
#pragma warning disable 1591


namespace VALMEBEX.IceLink
{
	[System.Runtime.InteropServices.ComVisible(true)]
	public class FrameRateController : FrameRatePipe
	{
		#region Fields

		private SmoothingContext _FrameDurationContext;
		private long _LastTimestamp = -1;

		#endregion

		#region Properties

		public override string Label
		{
			get { return "Frame-Rate Controller"; }
		}

		#endregion

		#region Constructors

		public FrameRateController(VideoFormat format)
			: base (format)
		{
		}

		#endregion

		#region Methods

		protected override void FrameRateChanged(double oldFrameRate, double newFrameRate)
		{
			base.FrameRateChanged(oldFrameRate, newFrameRate);

			// Cleared so the next throttled frame rebuilds it, seeded with the new duration.
			this._FrameDurationContext = null;
		}

		#endregion

		#region INativeFrameSink Members

		protected override void DoProcessFrame(VideoFrame frame, VideoBuffer inputBuffer)
		{
			double frameRate = this.FrameRate;
			// A rate of -1 passes every frame and resets timing, so later throttling starts fresh.
			if (frameRate == -1f)
			{
				this._LastTimestamp = -1;
				base.RaiseFrame(frame);
			}
			else if (frameRate == 0)
			{
				// A zero rate drops every frame.
				return;
			}
			else
			{
				// At 10,000,000 units per second, 30 fps gives 333,333.3 per frame.
				var frameDuration = 10000000.0 / frameRate;
				if (this._FrameDurationContext == null)
				{
					this._FrameDurationContext = new SmoothingContext(SmoothingContext.DefaultSmoothingFactor, frameDuration);
				}

				var nowTimestamp = ManagedStopwatch.GetTimestamp();
				// The first frame after a reset always passes and starts the timing.
				if (this._LastTimestamp == -1)
				{
					this._LastTimestamp = nowTimestamp;
					base.RaiseFrame(frame);
				}
				else
				{
					var diffTimestamp = nowTimestamp - this._LastTimestamp;
					// Only intervals of forwarded frames reach ProcessValue, and a dropped frame
					// leaves the gap growing until one passes.
					if (this._FrameDurationContext.TestValue(diffTimestamp) >= frameDuration)
					{
						this._FrameDurationContext.ProcessValue(diffTimestamp);
						this._LastTimestamp = nowTimestamp;
						base.RaiseFrame(frame);
					}
				}
			}
		}

		protected override void DoDestroy()
		{
		}

		#endregion
	}
}
