using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;

namespace VALMEBEX
{
#if !Xamarin
	[ComVisible(true)]
#endif	
	public class ByteOutputStream
	{
		// Fields & Properties
		
		private ByteCollection Bytes = new ByteCollection();
		public int Size { get { return Bytes.Count; } }
		
		// Methods

		public byte[] ToArray()
		{
			return Bytes.ToArray();
		}

		public void WriteBuffer(byte[] buffer)
		{
			Bytes.AddRange(buffer);
		}

		public void WriteBuffer(byte[] buffer, int offset, int length)
		{
			Bytes.AddRange(BitAssistant.SubArray(buffer, offset, length));
		}

		public void Write(byte value)
		{
			Bytes.Add(value);
		}

		public void WriteTo(ByteOutputStream stream)
		{
			stream.WriteBuffer(Bytes.ToArray());
		}

		public void Reset()
		{
			Bytes = new ByteCollection();
		}
	}
}
