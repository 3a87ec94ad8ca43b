/*
 * String helpers: a blank check that treats null as blank, and array slicing that copies elements
 * into a new array.
 */
namespace VALMEBEX
{
	using System;
	using System.Runtime.InteropServices;
	
	[ComVisible(true)]
	public class StringAssistant
	{
		public static bool IsNullOrWhiteSpace(string s)
		{
			return s == null || String.IsNullOrEmpty(s.Trim());
		}

		/// <summary>
		/// Copies from offset to the end, e.g. offset 1 of [a,b,c] gives [b,c].
		/// </summary>
		public static string[] SubArray(string[] array, int offset)
		{
			return StringAssistant.SubArray(array, offset, (array.Length - offset));
		}

		public static string[] SubArray(string[] array, int offset, int count)
		{
			string[] subArray = new string[count];
			for (int i = 0; i < count; i++)
				subArray[i] = array[offset + i];
			return subArray;
		}
	}
}
