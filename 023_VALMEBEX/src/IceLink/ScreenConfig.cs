using System;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// Screen configuration.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public class ScreenConfig
		: MediaConfig<ScreenConfig>
	{
		private Rectangle _Region;
		private double _FrameRate;

		/// <summary>
		/// Gets or sets the region to read from.
		/// </summary>
		/// <value>The region.</value>
		public Rectangle Region
		{
			get
			{
				return _Region;
			}
			set
			{
				// Null is rejected so that Origin, Size, X, Y, Width and Height can read through
				// Region without a check.
				if (value == null) throw new Exception("Region cannot be null.");
				_Region = value;
			}
		}

		/// <summary>
		/// Gets or sets the origin.
		/// </summary>
		/// <value>The origin.</value>
		public Point Origin
		{
			get
			{
				return Region.Origin;
			}
			set
			{
				// This changes the Rectangle in place, so any other holder of the same Rectangle
				// instance sees the change.
				Region.Origin = value;
			}
		}

		/// <summary>
		/// Gets the x-coordinate.
		/// </summary>
		/// <value>The x-coordinate.</value>
		public int X
		{
			get
			{
				return Origin.X;
			}
		}

		/// <summary>
		/// Gets the y-coordinate.
		/// </summary>
		/// <value>The y-coordinate.</value>
		public int Y
		{
			get
			{
				return Origin.Y;
			}
		}

		/// <summary>
		/// Gets or sets the size.
		/// </summary>
		/// <value>The size.</value>
		public Size Size
		{
			get
			{
				return Region.Size;
			}
			set
			{
				// The size is set on the shared Region object, as with Origin.
				Region.Size = value;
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
				// Zero and negative rates are rejected, so FrameRate is always positive after
				// construction.
				if (value <= 0) throw new Exception("Frame-rate must be greater than 0.");
				_FrameRate = value;
			}
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="VALMEBEX.IceLink.ScreenConfig"/> class.
		/// </summary>
		/// <param name="x">The region origin x-coordinate.</param>
		/// <param name="y">The region origin y-coordinate.</param>
		/// <param name="width">The region width.</param>
		/// <param name="height">The region height.</param>
		/// <param name="frameRate">Frame-rate.</param>
		public ScreenConfig(int x, int y, int width, int height, double frameRate)
			: this(new Point(x, y), new Size(width, height), frameRate)
		{
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="VALMEBEX.IceLink.ScreenConfig"/> class.
		/// </summary>
		/// <param name="x">The region origin x-coordinate.</param>
		/// <param name="y">The region origin y-coordinate.</param>
		/// <param name="width">The region width.</param>
		/// <param name="height">The region height.</param>
		/// <param name="frameRate">Frame-rate.</param>
		/// <param name="clockRate">The default RTP clock-rate to use when automatically creating codecs.</param>
		public ScreenConfig(int x, int y, int width, int height, double frameRate, int clockRate)
			: this(new Point(x, y), new Size(width, height), frameRate, clockRate)
		{
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="VALMEBEX.IceLink.ScreenConfig"/> class.
		/// </summary>
		/// <param name="origin">The region origin.</param>
		/// <param name="size">The region size.</param>
		/// <param name="frameRate">Frame-rate.</param>
		public ScreenConfig(Point origin, Size size, double frameRate)
			: this(new Rectangle(origin, size), frameRate)
		{
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="VALMEBEX.IceLink.ScreenConfig"/> class.
		/// </summary>
		/// <param name="origin">The region origin.</param>
		/// <param name="size">The region size.</param>
		/// <param name="frameRate">Frame-rate.</param>
		/// <param name="clockRate">The default RTP clock-rate to use when automatically creating codecs.</param>
		public ScreenConfig(Point origin, Size size, double frameRate, int clockRate)
			: this(new Rectangle(origin, size), frameRate, clockRate)
		{
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="VALMEBEX.IceLink.ScreenConfig"/> class.
		/// </summary>
		/// <param name="region">The region.</param>
		/// <param name="frameRate">Frame-rate.</param>
		public ScreenConfig(Rectangle region, double frameRate)
			: this(region, frameRate, 90000)
		{
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="VALMEBEX.IceLink.ScreenConfig"/> class.
		/// </summary>
		/// <param name="region">The region.</param>
		/// <param name="frameRate">Frame-rate.</param>
		/// <param name="clockRate">The default RTP clock-rate to use when automatically creating codecs.</param>
		public ScreenConfig(Rectangle region, double frameRate, int clockRate)
			: base(clockRate)
		{
			// Goes through the setters so the constructor applies the same null and rate checks.
			Region = region;
			FrameRate = frameRate;
		}

		/// <summary>
		/// Returns a <see cref="System.String"/> that represents the current <see cref="VALMEBEX.IceLink.ScreenConfig"/>.
		/// </summary>
		/// <returns>A <see cref="System.String"/> that represents the current <see cref="VALMEBEX.IceLink.ScreenConfig"/>.</returns>
		public override string ToString()
		{
			return string.Format("Clock Rate: {0}, X: {1}, Y: {2} Width: {3}, Height: {4}, Frame Rate: {5}", ClockRate.ToString(), X.ToString(), Y.ToString(), Width.ToString(), Height.ToString(), FrameRate.ToString());
		}

		/// <summary>
		/// Determines whether a config is equivalent to another config.
		/// </summary>
		/// <returns><c>true</c> if the configs are equal; otherwise, <c>false</c>.</returns>
		/// <param name="config">The other config.</param>
		public override bool IsEquivalent(ScreenConfig config)
		{
			if (!base.IsEquivalent(config)) return false;
			// Compares values and not the Region reference; the base check covers the clock rate
			// and whatever else the base compares.
			return X == config.X
				&& Y == config.Y
				&& Width == config.Width
				&& Height == config.Height
				&& FrameRate == config.FrameRate;
		}
	}
}
