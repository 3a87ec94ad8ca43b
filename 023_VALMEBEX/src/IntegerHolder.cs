/*
 * Mutable box for one int, so holders of the object share its value.
 */
using System.Runtime.InteropServices;

namespace VALMEBEX
{
	[ComVisible(true)]
	public class IntegerHolder
	{
		public int Value { get; set; }
		public IntegerHolder() { }
		public IntegerHolder(int value)
		{
			Value = value;
		}
	}
}
