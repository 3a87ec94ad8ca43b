/*
 * Mutable box for one float, so holders of the object share its value.
 */
using System.Runtime.InteropServices;

namespace VALMEBEX
{
	[ComVisible(true)]
	public class FloatHolder
	{
		public float Value { get; set; }
		public FloatHolder() { }
		public FloatHolder(float value)
		{
			Value = value;
		}
	}
}
