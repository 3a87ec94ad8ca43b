/*
 * Exposes a list of characters to COM as a class, with add, insert, remove, ranged-read and
 * array-export operations. Each one hands off directly to the list, so its index rules and
 * exceptions are those of List<T>.
 */
using System.Runtime.InteropServices;
using System.Collections.Generic;

namespace VALMEBEX
{
	[ComVisible(true)]
	public class CharacterCollection
	{
		private List<char> _List;

		public int Count
		{
			get { return _List.Count; }
		}

		public CharacterCollection()
		{
			_List = new List<char>();
		}

		public CharacterCollection(char[] buffer)
		{
			_List = new List<char>(buffer);
		}

		public void Add(char b)
		{
			_List.Add(b);
		}

		public void AddRange(char[] buffer)
		{
			_List.AddRange(buffer);
		}

		public void AddRange(CharacterCollection collection)
		{
			_List.AddRange(collection._List);
		}

		public void RemoveRange(int index, int count)
		{
			_List.RemoveRange(index, count);
		}

		public void InsertRange(int index, char[] buffer)
		{
			_List.InsertRange(index, buffer);
		}

		public void InsertRange(int index, CharacterCollection collection)
		{
			_List.InsertRange(index, collection._List);
		}

		public char[] GetRange(int index, int count)
		{
			// Returns a new array: on five items, GetRange(3, 2) gives the last two and
			// GetRange(4, 2) throws.
			return _List.GetRange(index, count).ToArray();
		}

		public char Get(int index)
		{
			return _List[index];
		}

		public char[] ToArray()
		{
			return _List.ToArray();
		}
	}
}
