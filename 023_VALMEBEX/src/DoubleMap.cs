/*
 * String-keyed dictionary of double values, exposed to COM as a class.
 */
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace VALMEBEX
{
	[ComVisible(true)]
	public class DoubleMap : Dictionary<string, double>
	{
	}
}
