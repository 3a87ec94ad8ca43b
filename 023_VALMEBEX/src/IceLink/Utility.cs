using System;
using System.Collections.Generic;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// Utility class.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public class Utility
	{
		/// <summary>
		/// Returns the first item from the array, or the default value if the array is null or empty.
		/// </summary>
		/// <returns>The or default.</returns>
		/// <param name="array">Array.</param>
		/// <typeparam name="T">The 1st type parameter.</typeparam>
		public static T FirstOrDefault<T>(T[] array)
		{
			// Null and empty arrays both give default(T), so a null T here does not tell the two
			// apart from a stored null.
			if (array == null || array.Length == 0)
			{
				return default(T);
			}
			return array[0];
		}

		/// <summary>
		/// Returns the first item from the list.
		/// </summary>
		/// <returns>The or default.</returns>
		/// <param name="list">List.</param>
		/// <typeparam name="T">The 1st type parameter.</typeparam>
		public static T FirstOrDefault<T>(List<T> list)
		{
			if (list == null || list.Count == 0)
			{
				return default(T);
			}
			return list[0];
		}

		/// <summary>
		/// Returns the last item from the array, or the default value if the array is null or empty.
		/// </summary>
		/// <returns>The or default.</returns>
		/// <param name="array">Array.</param>
		/// <typeparam name="T">The 1st type parameter.</typeparam>
		public static T LastOrDefault<T>(T[] array)
		{
			if (array == null || array.Length == 0)
			{
				return default(T);
			}
			return array[array.Length - 1];
		}

		/// <summary>
		/// Returns the last item from the list.
		/// </summary>
		/// <returns>The or default.</returns>
		/// <param name="list">List.</param>
		/// <typeparam name="T">The 1st type parameter.</typeparam>
		public static T LastOrDefault<T>(List<T> list)
		{
			if (list == null || list.Count == 0)
			{
				return default(T);
			}
			return list[list.Count - 1];
		}

		/// <summary>
		/// Returns the first item from the array, but only if it is the only item. Otherwise, it returns the default value.
		/// </summary>
		/// <returns>The or default.</returns>
		/// <param name="array">Array.</param>
		/// <typeparam name="T">The 1st type parameter.</typeparam>
		public static T SingleOrDefault<T>(T[] array)
		{
			// Returns the default for zero items and also for two or more, and does not throw the
			// way LINQ Single does.
			if (array == null || array.Length != 1)
			{
				return default(T);
			}
			return array[0];
		}

		/// <summary>
		/// Returns the first item from the array, but only if it is the only item. Otherwise, it returns the default value.
		/// </summary>
		/// <returns>The or default.</returns>
		/// <param name="list">List.</param>
		/// <typeparam name="T">The 1st type parameter.</typeparam>
		public static T SingleOrDefault<T>(List<T> list)
		{
			if (list == null || list.Count != 1)
			{
				return default(T);
			}
			return list[0];
		}

		/// <summary>
		/// Searches down a tree from the root until it reaches the end of every branch.
		/// </summary>
		/// <param name="root">Tree root.</param>
		/// <param name="childrenCallback">Children callback.</param>
		/// <param name="nodeCallback">Node callback.</param>
		/// <typeparam name="T">The 1st type parameter.</typeparam>
		public static void TreeSearch<T>(T root, Function1<T, T[]> childrenCallback, Action1<T> nodeCallback)
		{
			// Pre-order: a node is reported before its children. Recursion depth grows with tree
			// depth, and a cycle in childrenCallback never ends.
			nodeCallback(root);

			var children = childrenCallback(root);
			if (children != null)
			{
				foreach (var child in children)
				{
					TreeSearch(child, childrenCallback, nodeCallback);
				}
			}
		}

		/// <summary>
		/// Searches down a tree from the root until it reaches the end of every branch, firing a callback only for the leaf nodes.
		/// </summary>
		/// <param name="root">Tree root.</param>
		/// <param name="childrenCallback">Children callback.</param>
		/// <param name="nodeCallback">Node callback.</param>
		/// <typeparam name="T">The 1st type parameter.</typeparam>
		public static void TreeFindLeaves<T>(T root, Function1<T, T[]> childrenCallback, Action1<T> nodeCallback)
		{
			// Only a null from childrenCallback marks a leaf; an empty array gives no callback at
			// all for that node.
			var children = childrenCallback(root);
			if (children != null)
			{
				foreach (var child in children)
				{
					// Below the root this recurses, so only the leaves fire
					// nodeCallback.
					TreeFindLeaves(child, childrenCallback, nodeCallback);
				}
			}
			else nodeCallback(root);
		}

		/// <summary>
		/// Clones a list to a new list.
		/// </summary>
		/// <returns>The cloned list.</returns>
		/// <param name="list">List to clone.</param>
		/// <typeparam name="T">The 1st type parameter.</typeparam>
		public static List<T> Clone<T>(List<T> list)
		{
			var clonedList = new List<T>();
			// Shallow copy: the items are shared and only the list is new. A null list throws.
			clonedList.AddRange(list);
			return clonedList;
		}

		/// <summary>
		/// Converts an array to a list.
		/// </summary>
		/// <returns>The list.</returns>
		/// <param name="array">Array.</param>
		/// <typeparam name="T">The 1st type parameter.</typeparam>
		public static List<T> ToList<T>(T[] array)
		{
			var list = new List<T>();
			// A null array throws; there is no null guard here, unlike FirstOrDefault.
			for (int n = 0; n < array.Length; n++)
			{
				list.Add(array[n]);
			}
			return list;
		}

		/// <summary>
		/// Formats a double as a percentage to the specified number of decimal places.
		/// </summary>
		/// <returns>The double as a percentage.</returns>
		/// <param name="value">Value.</param>
		/// <param name="decimalPlaces">Decimal places.</param>
		public static string FormatDoubleAsPercent(double value, int decimalPlaces)
		{
			//cannot be negative
			if (decimalPlaces < 0) decimalPlaces = 0;

			//get the actual percentage
			var percent = value * 100d;
			// The current-culture ToString is used, so splitting on '.' assumes a period decimal
			// separator.
			var percentString = percent.ToString();

			//split on the period
			var percentValues = percentString.Split('.');

			//if there are no decimal values, add them
			if (percentValues.Length == 1)
			{
				// Whole numbers are padded, for example 0.5 with 2 places gives "50.00".
				if (decimalPlaces > 0) percentString += ".";
				for (int n = 0; n < decimalPlaces; n++) percentString += "0";
				return percentString;
			}

			//get the numbers before the decimal
			var beforeDecimal = percentValues[0];

			//if there are no numbers before the decimal, add a 0
			if (beforeDecimal.Length == 0) beforeDecimal = "0";

			//if there are no decimal places requested, return the value before the decimal
			if (decimalPlaces == 0)
			{
				return beforeDecimal;
			}

			//get the numbers after the decimal
			var afterDecimal = percentValues[1];

			//if the number of decimal places is too long, truncate it
			if (afterDecimal.Length > decimalPlaces)
			{
				// Extra digits are cut, not rounded, for example 0.12345 with 2 places gives
				// "12.34".
				afterDecimal = afterDecimal.Substring(0, decimalPlaces);
			}

			//otherwise, if the number of decimal places is too short, pad it
			else if (afterDecimal.Length < decimalPlaces)
			{
				var morePlaces = (decimalPlaces - afterDecimal.Length);
				for (int n = 0; n < morePlaces; n++)
				{
					afterDecimal += "0";
				}
			}

			//return the value
			return beforeDecimal + "." + afterDecimal;
		}

		/// <summary>
		/// Generates a SSRC value for use in RTP.
		/// </summary>
		/// <returns>The SSRC value.</returns>
		public static long GenerateSynchronizationSource()
		{
			var bytes = new byte[4];
			// Four random bytes are read as a 32-bit unsigned value, so the result fits 0 to
			// 2^32-1 in a long.
			LockedRandomizer.NextBytes(bytes);
			return Binary.FromBytes32(bytes, 0, false);
		}

		/// <summary>
		/// Gets a new ID.
		/// </summary>
		/// <returns>The ID.</returns>
		[Obsolete]
		public static string GenerateTieBreaker()
		{
			return GenerateId();
		}

		/// <summary>
		/// Gets a new ID.
		/// </summary>
		/// <returns>The ID.</returns>
		public static string GenerateId()
		{
			// Removing the hyphens gives 32 hex digits.
			return Guid.NewGuid().ToString().Replace("-", "");
		}

		/// <summary>
		/// Creates a spliced array.
		/// </summary>
		/// <returns>The spliced array.</returns>
		/// <param name="array">The array to splice.</param>
		/// <param name="index">The index at which to start the splice. If a negative value, uses the array length plus the index.</param>
		/// <param name="removeCount">The number of items to remove.</param>
		/// <param name="createArray">Creates an array.</param>
		/// <typeparam name="T">Array item type.</typeparam>
		public static T[] Splice<T>(T[] array, int index, int removeCount, Function1<int, T[]> createArray)
		{
			return Splice(array, index, removeCount, null, createArray);
		}

		/// <summary>
		/// Creates a spliced array.
		/// </summary>
		/// <returns>The spliced array.</returns>
		/// <param name="array">The array to splice.</param>
		/// <param name="index">The index at which to start the splice. If a negative value, uses the array length plus the index.</param>
		/// <param name="addItems">The items to add.</param>
		/// <param name="createArray">Creates an array.</param>
		/// <typeparam name="T">Array item type.</typeparam>
		public static T[] Splice<T>(T[] array, int index, T[] addItems, Function1<int, T[]> createArray)
		{
			return Splice(array, index, 0, addItems, createArray);
		}

		/// <summary>
		/// Creates a spliced array.
		/// </summary>
		/// <returns>The spliced array.</returns>
		/// <param name="array">The array to splice.</param>
		/// <param name="index">The index at which to start the splice. If a negative value, uses the array length plus the index.</param>
		/// <param name="removeCount">The number of items to remove.</param>
		/// <param name="addItems">The items to add.</param>
		/// <param name="createArray">Creates an array.</param>
		/// <typeparam name="T">Array item type.</typeparam>
		public static T[] Splice<T>(T[] array, int index, int removeCount, T[] addItems, Function1<int, T[]> createArray)
		{
			// A negative index counts from the end, for example -1 on length 5 becomes 4. One that
			// is still negative falls through to the throw below.
			if (index < 0 && (array.Length + index) >= 0)
			{
				index = (array.Length + index);
			}
			// The removed range must fit inside the array, so with index 3, removeCount 3 and
			// length 5 this throws.
			if (index < 0 || removeCount < 0 || (index + removeCount) > array.Length)
			{
				throw new Exception(string.Format("Cannot splice {0} items at index {1} from an array of length {2}.",
					removeCount.ToString(),
					index.ToString(),
					array.Length.ToString()));
			}
			var addItemsLength = (addItems == null) ? 0 : addItems.Length;
			// The new length is the old length minus the removed items plus the added ones, for
			// example 5 - 2 + 3 = 6. createArray must return an array of at least this size.
			var splicedArray = createArray(array.Length - removeCount + addItemsLength);
			int  arrayPos = 0, splicePos = 0, itemsPos = 0;
			// Copy the head, then the inserted items, then skip removeCount and copy the tail.
			while (splicePos < index)
			{
				splicedArray[arrayPos++] = array[splicePos++];
			}
			while (itemsPos < addItemsLength)
			{
				splicedArray[arrayPos++] = addItems[itemsPos++];
			}
			splicePos += removeCount;
			while (splicePos < array.Length)
			{
				splicedArray[arrayPos++] = array[splicePos++];
			}
			return splicedArray;
		}

		/// <summary>
		/// Converts a list of long values to an array of long values.
		/// </summary>
		/// <returns>The long array.</returns>
		/// <param name="longList">Long list.</param>
		public static long[] ToLongArray(List<long> longList)
		{
			// A null list throws; the order of the values is kept.
			var longArray = new long[longList.Count];
			for (int n = 0; n < longArray.Length; n++)
			{
				longArray[n] = longList[n];
			}
			return longArray;
		}

		/// <summary>
		/// Converts a list of integer values to an array of integer values.
		/// </summary>
		/// <returns>The integer array.</returns>
		/// <param name="intList">Integer list.</param>
		public static int[] ToIntArray(List<int> intList)
		{
			var intArray = new int[intList.Count];
			for (int n = 0; n < intArray.Length; n++)
			{
				intArray[n] = intList[n];
			}
			return intArray;
		}

		/// <summary>
		/// Converts a list of string values to an array of string values.
		/// </summary>
		/// <returns>The string array.</returns>
		/// <param name="stringList">String list.</param>
		public static string[] ToStringArray (List<string> stringList)
		{
			var stringArray = new string[stringList.Count];
			for (int n = 0; n < stringArray.Length; n++)
			{
				stringArray [n] = stringList [n];
			}
			return stringArray;
		}
	}
}
