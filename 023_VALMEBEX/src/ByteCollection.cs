/*
 * Exposes a list of bytes to COM as a class, with add, insert, remove, ranged-read and
 * array-export operations. Each one hands off directly to the list, so its index and range checks
 * are those of List<T>.
 */
using System.Runtime.InteropServices;
using System.Collections.Generic;

namespace VALMEBEX
{
	[ComVisible(true)]
	public class ByteCollection
	{
		private List<byte> _List;

		public int Count
		{
			get { return _List.Count; }
		}

		public ByteCollection()
		{
			_List = new List<byte>();
		}

		public ByteCollection(byte[] buffer)
		{
			_List = new List<byte>(buffer);
		}

		public void Add(byte b)
		{
			_List.Add(b);
		}

		public void AddRange(byte[] buffer)
		{
			_List.AddRange(buffer);
		}

		public void AddRange(ByteCollection collection)
		{
			// Reads the other instance's private list directly, so a ByteCollection can be
			// appended without first converting it to an array.
			_List.AddRange(collection._List);
		}

		public void RemoveRange(int index, int count)
		{
			_List.RemoveRange(index, count);
		}

		public void InsertRange(int index, byte[] buffer)
		{
			_List.InsertRange(index, buffer);
		}

		public void InsertRange(int index, ByteCollection collection)
		{
			_List.InsertRange(index, collection._List);
		}

		public byte[] GetRange(int index, int count)
		{
			return _List.GetRange(index, count).ToArray();
		}

		public byte Get(int index)
		{
			return _List[index];
		}

		public byte[] ToArray()
		{
			return _List.ToArray();
		}
	}
}
