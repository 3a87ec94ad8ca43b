using System;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// Holder class for boolean values.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public class BooleanHolder
	{
		/// <summary>
		/// Gets or sets the value.
		/// </summary>
		/// <value>The value.</value>
		public Boolean Value
		{
			// The default constructor leaves this false, so a callee that never assigns it reports
			// false to the caller sharing the holder.
			get;
			set;
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="BooleanHolder"/> class.
		/// </summary>
		public BooleanHolder()
		{

		}

		/// <summary>
		/// Initializes a new instance of the <see cref="BooleanHolder"/> class.
		/// </summary>
		/// <param name="value">The value.</param>
		public BooleanHolder(Boolean value)
		{
			// Only the initial value is set here; later writes through Value are seen by every
			// holder reference.
			Value = value;
		}
	}
}
