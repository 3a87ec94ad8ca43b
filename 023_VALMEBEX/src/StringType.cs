/*
 * Values start at 1, so a zero default matches no member.
 */
using System;

namespace VALMEBEX
{
	internal enum StringType
	{
		None = 1,
		Single = 2,
		Double = 3
	}
}
