/*
 * String-keyed dictionary of float values, exposed to COM as a class.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace VALMEBEX
{
	[ComVisible(true)]
	public class FloatMap : Dictionary<string, Single>
	{
	}
}
