using System;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// Holder class for byte values.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public class ByteHolder
	{
		/// <summary>
		/// Gets or sets the value.
		/// </summary>
		/// <value>The value.</value>
		public Byte Value
		{
			// Without an assignment this stays zero, so callers cannot tell an unset holder from a
			// written zero.
			get;
			set;
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="ByteHolder"/> class.
		/// </summary>
		public ByteHolder()
		{

		}

		/// <summary>
		/// Initializes a new instance of the <see cref="ByteHolder"/> class.
		/// </summary>
		/// <param name="value">The value.</param>
		public ByteHolder(Byte value)
		{
			// The holder lets a callee return a byte through a shared object rather than a return
			// value.
			Value = value;
		}
	}
}
