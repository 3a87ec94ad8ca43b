/*
 * String-keyed dictionary of int values, exposed to COM as a class.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace VALMEBEX
{
	[ComVisible(true)]
	public class IntegerMap : Dictionary<string, Int32>
	{
	}
}
