/*
 * Values start at 1, so a zero default matches no mode.
 */
using System;

namespace VALMEBEX
{
	internal enum JsonCheckerMode
	{
		Array = 1,
		Done = 2,
		Key = 3,
		Object = 4,
		String = 5
	}
}
