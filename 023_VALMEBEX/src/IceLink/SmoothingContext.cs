namespace VALMEBEX.IceLink
{
	/// <summary>
	/// Provides smoothing using a simple exponential average.
	/// </summary>
	internal class SmoothingContext
	{
		/// <summary>
		/// Gets the default smoothing factor: 0.875.
		/// </summary>
		public static double DefaultSmoothingFactor
		{
			get { return 7.0 / 8.0; }
		}

		/// <summary>
		/// Gets or sets the smoothing factor used to determine how much
		/// of the average should be retained.
		/// </summary>
		public double SmoothingFactor { get; set; }

		/// <summary>
		/// Gets the current average of all the processed data.
		/// </summary>
		public double AverageValue { get; private set; }

		/// <summary>
		/// Gets the current number of samples processed.
		/// </summary>
		public long SampleCount { get; private set; }

		/// <summary>
		/// Initializes a new instance of the <see cref="SmoothingContext"/> class.
		/// </summary>
		public SmoothingContext()
			: this(DefaultSmoothingFactor)
		{
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="SmoothingContext"/> class.
		/// </summary>
		/// <param name="smoothingFactor">The smoothing factor to use.</param>
		public SmoothingContext(double smoothingFactor)
			: this(smoothingFactor, 0.0)
		{
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="SmoothingContext"/> class.
		/// </summary>
		/// <param name="smoothingFactor">The smoothing factor to use.</param>
		/// <param name="initialAverageValue">The initial average value to use.</param>
		public SmoothingContext(double smoothingFactor, double initialAverageValue)
		{
			SmoothingFactor = smoothingFactor;
			AverageValue = initialAverageValue;
			SampleCount = 0;
		}

		/// <summary>
		/// Tests a new value, without constructing the average.
		/// </summary>
		/// <param name="value">The value to test.</param>
		/// <returns>The value the average would be, given the new value.</returns>
		public double TestValue(double value)
		{
			// Does the same calculation as ProcessValue but does not change the average or the
			// sample count.
			return (SmoothingFactor * AverageValue + (1 - SmoothingFactor) * value);
		}

		/// <summary>
		/// Incorporates the value into the current average.
		/// </summary>
		/// <param name="value">The value to incorporate.</param>
		public void ProcessValue(double value)
		{
			SampleCount++;
			// Each new value counts for 1 - factor. At 0.875, an average of 10 and a value of 18
			// give 11.
			AverageValue = SmoothingFactor * AverageValue + (1 - SmoothingFactor) * value;
		}

		/// <summary>
		/// Resets this instance.
		/// </summary>
		public void Reset()
		{
			// Reset goes back to 0, not to the initial value given to the constructor.
			AverageValue = 0;
			SampleCount = 0;
		}
	}
}
