using System;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// Video configuration.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public class VideoConfig
		: MediaConfig<VideoConfig>
	{
		private Size _Size;
		private double _FrameRate;

		/// <summary>
		/// Gets or sets the size.
		/// </summary>
		/// <value>The size.</value>
		public Size Size
		{
			get
			{
				return _Size;
			}
			set
			{
				// Null is rejected so that Width and Height can read Size without a check.
				if (value == null) throw new Exception("Size cannot be null.");
				_Size = value;
			}
		}

		/// <summary>
		/// Gets the width.
		/// </summary>
		/// <value>The width.</value>
		public int Width
		{
			get
			{
				return Size.Width;
			}
		}

		/// <summary>
		/// Gets the height.
		/// </summary>
		/// <value>The height.</value>
		public int Height
		{
			get
			{
				return Size.Height;
			}
		}

		/// <summary>
		/// Gets or sets the frame-rate.
		/// </summary>
		/// <value>The frame-rate.</value>
		public double FrameRate
		{
			get
			{
				return _FrameRate;
			}
			set
			{
				// Must be above zero, so FrameDuration's -1 branch cannot be reached by way of
				// this setter.
				if (value <= 0) throw new Exception("Frame-rate must be greater than 0.");
				_FrameRate = value;
			}
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="VALMEBEX.IceLink.VideoConfig"/> class.
		/// </summary>
		/// <param name="width">The capture width.</param>
		/// <param name="height">The capture height.</param>
		/// <param name="frameRate">Frame-rate.</param>
		public VideoConfig(int width, int height, double frameRate)
			: this(new Size(width, height), frameRate)
		{
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="VALMEBEX.IceLink.VideoConfig"/> class.
		/// </summary>
		/// <param name="width">The capture width.</param>
		/// <param name="height">The capture height.</param>
		/// <param name="frameRate">Frame-rate.</param>
		/// <param name="clockRate">The default RTP clock-rate to use when automatically creating codecs.</param>
		public VideoConfig(int width, int height, double frameRate, int clockRate)
			: this(new Size(width, height), frameRate, clockRate)
		{
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="VALMEBEX.IceLink.VideoConfig"/> class.
		/// </summary>
		/// <param name="size">The capture size.</param>
		/// <param name="frameRate">Frame-rate.</param>
		public VideoConfig(Size size, double frameRate)
			: this(size, frameRate, 90000)
		{
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="VALMEBEX.IceLink.VideoConfig"/> class.
		/// </summary>
		/// <param name="size">The capture size.</param>
		/// <param name="frameRate">Frame-rate.</param>
		/// <param name="clockRate">The default RTP clock-rate to use when automatically creating codecs.</param>
		public VideoConfig(Size size, double frameRate, int clockRate)
			: base(clockRate)
		{
			// The setters run the null and rate checks during construction.
			Size = size;
			FrameRate = frameRate;
		}

		/// <summary>
		/// Returns a <see cref="System.String"/> that represents the current <see cref="VALMEBEX.IceLink.VideoConfig"/>.
		/// </summary>
		/// <returns>A <see cref="System.String"/> that represents the current <see cref="VALMEBEX.IceLink.VideoConfig"/>.</returns>
		public override string ToString()
		{
			return string.Format("Clock Rate: {0}, Width: {1}, Height: {2}, Frame Rate: {3}", ClockRate.ToString(), Width.ToString(), Height.ToString(), FrameRate.ToString());
		}

		/// <summary>
		/// Determines whether a config is equivalent to another config.
		/// </summary>
		/// <returns><c>true</c> if the configs are equal; otherwise, <c>false</c>.</returns>
		/// <param name="config">The other config.</param>
		public override bool IsEquivalent(VideoConfig config)
		{
			if (!base.IsEquivalent(config)) return false;
			return Width == config.Width
				&& Height == config.Height
				&& FrameRate == config.FrameRate;
		}

		/// <summary>
		/// Gets the frame duration (in milliseconds).
		/// </summary>
		/// <value>The frame duration (in milliseconds) or -1 if the frame-rate is &lt;= 0.</value>
		public double FrameDuration
		{
			get
			{
				// Duration is 1000 divided by the rate, so 30 fps gives about 33.33 ms and 25 fps
				// gives 40 ms.
				double fr = FrameRate;
				if (fr <= 0) return -1;
				else return 1000 / fr;
			}
		}
	}
}
