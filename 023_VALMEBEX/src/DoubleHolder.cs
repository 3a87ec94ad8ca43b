/*
 * Mutable box for one double, so holders of the object share its value.
 */
using System.Runtime.InteropServices;

namespace VALMEBEX
{
	[ComVisible(true)]
	public class DoubleHolder
	{
		public double Value { get; set; }
		public DoubleHolder() { }
		public DoubleHolder(double value)
		{
			Value = value;
		}
	}
}
