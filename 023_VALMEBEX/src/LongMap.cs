/*
 * String-keyed dictionary of long values, exposed to COM as a class.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace VALMEBEX
{
	[ComVisible(true)]
	public class LongMap : Dictionary<string, Int64>
	{
	}
}
