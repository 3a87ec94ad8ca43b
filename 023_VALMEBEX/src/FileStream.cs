/*
 * Reads and writes fixed-width integers of 8 to 64 bits and length-prefixed byte blocks over a
 * wrapped VALMEBEX.IceLink.FileStream, in the byte order set by LittleEndian. Writes encode
 * through the Binary ToBytes methods and pass the bytes to the wrapped file's Write, or to its
 * WriteTo with a location for the To methods. Reads of 16 bits and more go through GetValue, which
 * places the bytes in a zeroed 4- or 8-byte buffer and throws if the file has too few; Binary then
 * decodes from the offset where the bytes landed. The opaque methods write a length prefix and
 * then the data, and read them back in that order.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;
using File = VALMEBEX.IceLink.FileStream;

namespace VALMEBEX
{
	[ComVisible(true)]
	public class FileStream
	{
		private File _File;
		public File File { get { return _File; } }
		/// <summary>
		/// Defaults to false. It is passed to every Binary call and decides where GetValue places
		/// the bytes.
		/// </summary>
		public bool LittleEndian { get; set; }

		public FileStream(File file)
		{
			_File = file;
		}
		/// <summary>
		/// Reads count bytes into a zeroed buffer of length bytes. Little-endian data fills the low
		/// end, big-endian data the high end, and the readers decode from where the bytes land.
		/// Example: big-endian, length 4, count 3 lands in bytes 1 to 3.
		/// </summary>
		private byte[] GetValue(int length, int count)
		{
			var value = new byte[length];
			for (int i=0; i<length; i++)
			{
				value[i] = 0x00;
			}
			int countRead;
			if (LittleEndian)
			{
				countRead = this.File.Read(value, 0, count);
			}
			else
			{
				countRead = this.File.Read(value, (length - count), count);
			}
			// A short read throws here, unlike Read, which returns fewer bytes.
			if (countRead != count)
			{
				throw new System.Exception("Cannot read value beyond end of File.");
			}
			return value;
		}
		private byte[] GetValue32(int count)
		{
			return GetValue(4, count);
		}
		private byte[] GetValue64(int count)
		{
			return GetValue(8, count);
		}
		public void Write(byte[] value)
		{
			this.File.Write(value, 0, value.Length);
		}
		public void Write8(int value)
		{
			var valueByte = new byte[1];
			valueByte[0] = (byte)value;
			Write(valueByte);
		}
		public void Write16(int value)
		{
			Write(Binary.ToBytes16(value, LittleEndian));
		}
		public void Write24(int value)
		{
			Write(Binary.ToBytes24(value, LittleEndian));
		}
		public void Write32(long value)
		{
			Write(Binary.ToBytes32(value, LittleEndian));
		}
		public void Write40(long value)
		{
			Write(Binary.ToBytes40(value, LittleEndian));
		}
		public void Write48(long value)
		{
			Write(Binary.ToBytes48(value, LittleEndian));
		}
		public void Write56(long value)
		{
			Write(Binary.ToBytes56(value, LittleEndian));
		}
		public void Write64(long value)
		{
			Write(Binary.ToBytes64(value, LittleEndian));
		}
		/// <summary>
		/// Writes the length prefix first and then the bytes, the order ReadOpaque8 reads them
		/// back.
		/// </summary>
		public void WriteOpaque8(byte[] value)
		{
			Write8(value.Length);
			Write(value);
		}
		public void WriteOpaque16(byte[] value)
		{
			Write16(value.Length);
			Write(value);
		}
		public void WriteOpaque24(byte[] value)
		{
			Write24(value.Length);
			Write(value);
		}
		public void WriteOpaque32(byte[] value)
		{
			Write32(value.Length);
			Write(value);
		}
		public void WriteOpaque40(byte[] value)
		{
			Write40(value.Length);
			Write(value);
		}
		public void WriteOpaque48(byte[] value)
		{
			Write48(value.Length);
			Write(value);
		}
		public void WriteOpaque56(byte[] value)
		{
			Write56(value.Length);
			Write(value);
		}
		public void WriteOpaque64(byte[] value)
		{
			Write64(value.Length);
			Write(value);
		}
		/// <summary>
		/// If the file has fewer than length bytes, the result is trimmed to the count File.Read
		/// reports instead of throwing.
		/// </summary>
		public byte[] Read(int length)
		{
			var value = new byte[length];
			var countRead = this.File.Read(value, 0, length);
			if (countRead != length) value = BitAssistant.SubArray(value, 0, countRead);
			return value;
		}
		public int Read8()
		{
			var value = new byte[1];
			this.File.Read(value, 0, 1);
			return value[0];
		}
		public int Read16()
		{
			// Reads 2 bytes into a 4-byte buffer. The Binary decoder gets that buffer at the offset
			// where the bytes landed, with LittleEndian.
			return Binary.FromBytes16(GetValue32(2), LittleEndian ? 0 : 2, LittleEndian);
		}
		public int Read24()
		{
			// When big-endian, three bytes in a 4-byte buffer land at bytes 1 to 3, hence offset
			// 1.
			return Binary.FromBytes24(GetValue32(3), LittleEndian ? 0 : 1, LittleEndian);
		}
		public long Read32()
		{
			// Uses an 8-byte buffer, so big-endian data lands at bytes 4 to 7 and decoding starts
			// at 4.
			return Binary.FromBytes32(GetValue64(4), LittleEndian ? 0 : 4, LittleEndian);
		}
		/// <summary>
		/// Big-endian offset is 8 minus the width: 3 here, and 2 and 1 for the 48- and 56-bit
		/// readers.
		/// </summary>
		public long Read40()
		{
			return Binary.FromBytes40(GetValue64(5), LittleEndian ? 0 : 3, LittleEndian);
		}
		public long Read48()
		{
			return Binary.FromBytes48(GetValue64(6), LittleEndian ? 0 : 2, LittleEndian);
		}
		public long Read56()
		{
			return Binary.FromBytes56(GetValue64(7), LittleEndian ? 0 : 1, LittleEndian);
		}
		public long Read64()
		{
			// All eight bytes fill the buffer, so the offset is 0 in either byte order.
			return Binary.FromBytes64(GetValue64(8), 0, LittleEndian);
		}
		/// <summary>
		/// Reads a one-byte length and then that many bytes through Read, so a short file yields a
		/// shorter array.
		/// </summary>
		public byte[] ReadOpaque8()
		{
			var length = Read8();
			if (length < 0) return null;
			return Read(length);
		}
		public byte[] ReadOpaque16()
		{
			var length = Read16();
			if (length < 0) return null;
			return Read(length);
		}
		public byte[] ReadOpaque24()
		{
			var length = Read24();
			if (length < 0) return null;
			return Read(length);
		}
		public byte[] ReadOpaque32()
		{
			// Casting the 32-bit length to int makes values from 2147483648 upward negative, and
			// those return null.
			var length = (int)Read32();
			if (length < 0) return null;
			return Read(length);
		}
		public void WriteTo(int location, byte[] value)
		{
			this.File.WriteTo(location, value, 0, value.Length);
		}
		public void Write8To(int location, int value)
		{
			var loc = location;
			var valueByte = new byte[1];
			valueByte[0] = (byte)value;
			WriteTo(loc, valueByte);
		}
		public void Write16To(int location, int value)
		{
			WriteTo(location, Binary.ToBytes16(value, LittleEndian));
		}
		public void Write24To(int location, int value)
		{
			WriteTo(location, Binary.ToBytes24(value, LittleEndian));
		}
		public void Write32To(int location, long value)
		{
			WriteTo(location, Binary.ToBytes32(value, LittleEndian));
		}
		public void Write40To(int location, long value)
		{
			WriteTo(location, Binary.ToBytes40(value, LittleEndian));
		}
		public void Write48To(int location, long value)
		{
			WriteTo(location, Binary.ToBytes48(value, LittleEndian));
		}
		public void Write56To(int location, long value)
		{
			WriteTo(location, Binary.ToBytes56(value, LittleEndian));
		}
		public void Write64To(int location, long value)
		{
			WriteTo(location, Binary.ToBytes64(value, LittleEndian));
		}
		public void WriteOpaque8To(int location, byte[] value)
		{
			Write8To(location, value.Length);
			WriteTo(location + 1, value);
		}
		/// <summary>
		/// The data starts right after the prefix: WriteOpaque16To(10, five bytes) puts the length
		/// at 10 and 11 and the data at 12 to 16.
		/// </summary>
		public void WriteOpaque16To(int location, byte[] value)
		{
			Write16To(location, value.Length);
			WriteTo(location + 2, value);
		}
		public void WriteOpaque24To(int location, byte[] value)
		{
			Write24To(location, value.Length);
			WriteTo(location + 3, value);
		}
		public void WriteOpaque32To(int location, byte[] value)
		{
			Write32To(location, value.Length);
			WriteTo(location + 4, value);
		}
		public void WriteOpaque40To(int location, byte[] value)
		{
			Write40To(location, value.Length);
			WriteTo(location + 5, value);
		}
		public void WriteOpaque48To(int location, byte[] value)
		{
			Write48To(location, value.Length);
			WriteTo(location + 6, value);
		}
		public void WriteOpaque56To(int location, byte[] value)
		{
			Write56To(location, value.Length);
			WriteTo(location + 7, value);
		}
		public void WriteOpaque64To(int location, byte[] value)
		{
			Write64To(location, value.Length);
			WriteTo(location + 8, value);
		}
	}
}
