using System;
using System.Linq;
using System.Runtime.Serialization.Json;
using System.Collections.Generic;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// Represents a byte output stream.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public class ByteOutputStream
	{
		/// <summary>
		/// Append order is kept, so ToArray returns bytes in the order they were written.
		/// </summary>
		private ByteCollection Bytes = new ByteCollection();

		/// <summary>
		/// Resets this instance.
		/// </summary>
		public void Reset()
		{
			// A new collection is created, so arrays already returned by ToArray keep their
			// contents.
			Bytes = new ByteCollection();
		}

		/// <summary>
		/// Gets the size of the byte buffer.
		/// </summary>
		/// <value>The size of the byte buffer.</value>
		public int Size
		{
			get { return Bytes.Count; }
		}

		/// <summary>
		/// Converts this instance to a byte array.
		/// </summary>
		/// <returns>A byte array.</returns>
		public byte[] ToArray()
		{
			return Bytes.ToArray();
		}

		/// <summary>
		/// Writes a buffer to this instance.
		/// </summary>
		/// <param name="buffer">The buffer.</param>
		public void WriteBuffer(byte[] buffer)
		{
			Bytes.AddRange(buffer);
		}

		/// <summary>
		/// Writes a buffer to this instance.
		/// </summary>
		/// <param name="buffer">The buffer.</param>
		/// <param name="offset">The offset.</param>
		/// <param name="length">The length.</param>
		public void WriteBuffer(byte[] buffer, Int32 offset, Int32 length)
		{
			// Only the slice is appended; offset 2 and length 3 copy buffer[2] through buffer[4].
			Bytes.AddRange(BitAssistant.SubArray(buffer, offset, length));
		}

		/// <summary>
		/// Writes a byte to this instance.
		/// </summary>
		/// <param name="value">The value.</param>
		public void Write(Byte value)
		{
			Bytes.Add(value);
		}

		/// <summary>
		/// Writes the contents of this instance to another instance.
		/// </summary>
		/// <param name="stream">The stream.</param>
		public void WriteTo(ByteOutputStream stream)
		{
			// The contents are copied into the target, so both streams hold the bytes
			// independently afterwards.
			stream.WriteBuffer(Bytes.ToArray());
		}
	}
}
