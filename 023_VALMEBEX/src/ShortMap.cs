/*
 * String-keyed dictionary of short values, exposed to COM as a class.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace VALMEBEX
{
	[ComVisible(true)]
	public class ShortMap : Dictionary<string, Int16>
	{
	}
}
