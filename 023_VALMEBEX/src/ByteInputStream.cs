/*
 * Reads forward through a byte array held by reference, tracking a current position and one marked
 * position that Reset returns to. Both positions start at the constructor's offset, and
 * single-byte Read yields -1 once the array is used up.
 */
using System.Runtime.InteropServices;

namespace VALMEBEX
{
	/// <summary>バイト配列のInputStreamを提供する</summary>
	[ComVisible(true)]
	public class ByteInputStream
	{
		/// <summary>ストリームそのもの</summary>
		private byte[] Bytes;

		/// <summary>現在の位置</summary>
		private int Position;

		/// <summary>マークされた位置</summary>
		private int MarkedPosition;

		public ByteInputStream(byte[] bytes) : this(bytes, 0)
		{
		}

		public ByteInputStream(byte[] bytes, int offset)
		{
			Bytes = bytes;
			Position = offset;
			MarkedPosition = offset;
		}

		public int Available
		{
			get 
			{
				return Bytes.Length - Position;
			}
		}

		public void Mark()
		{
			MarkedPosition = Position;
		}

		public int Read()
		{
			if(Available >= 1)
			{
				int result =  Bytes[Position++];
				if(result < 0)
				{
					return 256 + result;
				}
				else
				{
					return result;
				}
			}
			else
			{
				return -1;
			}
		}

		public int Read(byte[] buffer, int offset, int length)
		{
			// Clamps the request to the bytes left: with 10 bytes at position 8, asking for 5
			// copies 2, moves to 10 and returns 2. At the end it returns 0, not -1.
			if(length >= Available)
			{
				length = Available;
			}
			BitAssistant.Copy(Bytes, Position, buffer, offset, length);
			Position += length;
			return length;
		}

		public void Reset()
		{
			Position = MarkedPosition;
		}

		public int Skip(int n)
		{
			int end = MathAssistant.Min(Bytes.Length, Position + n);
			int skipped = end - Position;
			Position = end;
			return skipped;
		}
	}
}
