/*
 * Exposes a list of booleans to COM as a class, with add, insert, remove, ranged-read and
 * array-export operations. Each one hands off directly to the list, so its index rules and
 * exceptions are those of List<T>.
 */
using System.Runtime.InteropServices;
using System.Collections.Generic;

namespace VALMEBEX
{
	[ComVisible(true)]
	public class BooleanCollection
	{
		private List<bool> _List;

		public int Count
		{
			get { return _List.Count; }
		}

		public BooleanCollection()
		{
			_List = new List<bool>();
		}

		public BooleanCollection(bool[] buffer)
		{
			_List = new List<bool>(buffer);
		}

		public void Add(bool b)
		{
			_List.Add(b);
		}

		public void AddRange(bool[] buffer)
		{
			_List.AddRange(buffer);
		}

		public void AddRange(BooleanCollection collection)
		{
			_List.AddRange(collection._List);
		}

		public void RemoveRange(int index, int count)
		{
			_List.RemoveRange(index, count);
		}

		public void InsertRange(int index, bool[] buffer)
		{
			_List.InsertRange(index, buffer);
		}

		public void InsertRange(int index, BooleanCollection collection)
		{
			_List.InsertRange(index, collection._List);
		}

		public bool[] GetRange(int index, int count)
		{
			// Copies the slice into a new array, and index plus count must not exceed Count: with
			// ten items, GetRange(8, 2) works but GetRange(8, 3) throws.
			return _List.GetRange(index, count).ToArray();
		}

		public bool Get(int index)
		{
			return _List[index];
		}

		public bool[] ToArray()
		{
			return _List.ToArray();
		}
	}
}
