namespace VALMEBEX.IceLink
{
	/// <summary>
	/// Represents a double.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public class DoubleHolder
	{
		public double Value
		{
			get;
			set;
		}
		/// <summary>
		/// Initializes a new instance of the <see cref="VALMEBEX.IceLink.DoubleHolder"/> class.
		/// </summary>
		public DoubleHolder()
		{
		}
		/// <summary>
		/// Initializes a new instance of the <see cref="VALMEBEX.IceLink.DoubleHolder"/> class.
		/// </summary>
		/// <param name="value">The value.</param>
		public DoubleHolder(double value)
		{
			Value = value;
		}
	}
}
