using System;
using System.IO;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Helps with file IO.
    /// </summary>
    [ComVisibleAttribute(true)]
    public class FileAssistant
    {
        /// <summary>
        /// Set once in the constructor. Every read and write goes through this stream at its
        /// current position, except the WriteTo family.
        /// </summary>
        private FileStream _File;
        /// <summary>
        /// The file.
        /// </summary>
        public FileStream File
        {
            get { return _File; }
        }

        /// <summary>
        /// Reads all bytes.
        /// </summary>
        /// <param name="path">Path.</param>
        /// <returns>Dat.</returns>
        public static byte[] ReadAllBytes(string path)
        {
            // Stays null if opening or reading throws, so callers get null rather than an
            // exception.
            byte[] data = null;
            FileStream stream = new FileStream(path);
            try
            {
                stream.Open(FileStreamAccess.Read);
                // The length is cast to int, so this only covers files under 2 GB. A single Read
                // call is expected to fill the whole array.
                data = new byte[(int)stream.Length];
                stream.Read(data, 0, data.Length);
            }
            catch (Exception ex)
            {
                // Read errors are logged and swallowed. Close still runs in the finally block.
                Log.Error("Could not read file: " + path, ex);
            }
            finally
            {
                // A failure to close is logged separately so it does not replace the data already
                // read.
                try
                {
                    stream.Close();
                }
                catch (Exception ex)
                {
                    Log.Error("Could not close file: " + path, ex);
                }
            }
            return data;
        }

        /// <summary>
        /// Whether the data is little endian.
        /// </summary>
        public bool LittleEndian { get; set; }

        /// <summary>
        /// Creates a file assistant.
        /// </summary>
        /// <param name="file">The file.</param>
        public FileAssistant(FileStream file)
        {
            // The stream is not opened here. The caller must open it with the right access mode
            // before reading or writing.
            _File = file;
        }

        /// <summary>
        /// Reads count bytes into a zeroed buffer of length bytes, aligning them by byte order.
        /// Little endian fills from index 0. Big endian fills the last count bytes. For example, a
        /// big-endian 3-byte read into a 4-byte buffer leaves index 0 at zero and fills indexes 1
        /// to 3. The readers then decode from the offset where the bytes land.
        /// </summary>
        private byte[] GetValue(int length, int count)
        {
            byte[] value = new byte[length];
            for (int index = 0; index < length; index++)
            {
                // The padding bytes are zeroed; the readers decode only the bytes read.
                value[index] = 0;
            }
            int offset;
            if (LittleEndian)
            {
                offset = this.File.Read(value, 0, count);
            }
            else
            {
                offset = this.File.Read(value, length - count, count);
            }
            // A short read means the end of the file was reached. Partial values throw instead of
            // decoding with missing bytes.
            if (offset != count)
            {
                throw new Exception("Cannot read value beyond end of File.");
            }
            return value;
        }

        /// <summary>
        /// 2- and 3-byte values are decoded from a 4-byte buffer.
        /// </summary>
        private byte[] GetValue32(int count)
        {
            return GetValue(4, count);
        }

        /// <summary>
        /// 4- to 7-byte values are decoded from an 8-byte buffer.
        /// </summary>
        private byte[] GetValue64(int count)
        {
            return GetValue(8, count);
        }

        /// <summary>
        /// Writes a binary buffer.
        /// </summary>
        /// <param name="value">The value.</param>
        public void Write(byte[] value)
        {
            Write(value, 0, value.Length);
        }

        /// <summary>
        /// Writes a binary buffer.
        /// </summary>
        /// <param name="value">The value.</param>
        /// <param name="offset">The offset.</param>
        /// <param name="length">The length of data.</param>
        public void Write(byte[] value, int offset, int length)
        {
            this.File.Write(value, offset, length);
        }

        /// <summary>
        /// Writes a 1 byte integer.
        /// </summary>
        /// <param name="value">The value.</param>
        public void Write8(int value)
        {
            // Only the low 8 bits of value are kept.
            Write(new byte[] { (byte)value });
        }

        /// <summary>
        /// Writes a 2 byte integer.
        /// </summary>
        /// <param name="value">The value.</param>
        public void Write16(int value)
        {
            Write(Binary.ToBytes16(value, LittleEndian));
        }

        /// <summary>
        /// Writes a 3 byte integer.
        /// </summary>
        /// <param name="value">The value.</param>
        public void Write24(int value)
        {
            Write(Binary.ToBytes24(value, LittleEndian));
        }

        /// <summary>
        /// Writes a 4 byte long.
        /// </summary>
        /// <param name="value">The value.</param>
        public void Write32(long value)
        {
            Write(Binary.ToBytes32(value, LittleEndian));
        }

        /// <summary>
        /// Writes a 5 byte long.
        /// </summary>
        /// <param name="value">The value.</param>
        public void Write40(long value)
        {
            Write(Binary.ToBytes40(value, LittleEndian));
        }

        /// <summary>
        /// Writes a 6 byte long.
        /// </summary>
        /// <param name="value">The value.</param>
        public void Write48(long value)
        {
            Write(Binary.ToBytes48(value, LittleEndian));
        }

        /// <summary>
        /// Writes a 7 byte long.
        /// </summary>
        /// <param name="value">The value.</param>
        public void Write56(long value)
        {
            Write(Binary.ToBytes56(value, LittleEndian));
        }

        /// <summary>
        /// Writes an 8 byte long.
        /// </summary>
        /// <param name="value">The value.</param>
        public void Write64(long value)
        {
            Write(Binary.ToBytes64(value, LittleEndian));
        }

        /// <summary>
        /// Writes opaque 8 bit data.
        /// </summary>
        /// <param name="value">The data.</param>
        public void WriteOpaque8(byte[] value)
        {
            // The length prefix is one byte, so only the low 8 bits of the array length are
            // written. Data of 256 bytes or more gets a prefix that does not match.
            Write8(value.Length);
            Write(value);
        }

        /// <summary>
        /// Writes opaque 16 bit data.
        /// </summary>
        /// <param name="value">The data.</param>
        public void WriteOpaque16(byte[] value)
        {
            // Same layout with a 2-byte prefix in the current byte order. The prefix is written
            // first, followed by the raw bytes.
            Write16(value.Length);
            Write(value);
        }

        /// <summary>
        /// Writes opaque 24 bit data.
        /// </summary>
        /// <param name="value">The data.</param>
        public void WriteOpaque24(byte[] value)
        {
            Write24(value.Length);
            Write(value);
        }

        /// <summary>
        /// Writes opaque 32 bit data.
        /// </summary>
        /// <param name="value">The data.</param>
        public void WriteOpaque32(byte[] value)
        {
            Write32(value.Length);
            Write(value);
        }

        /// <summary>
        /// Writes opaque 40 bit data.
        /// </summary>
        /// <param name="value">The data.</param>
        public void WriteOpaque40(byte[] value)
        {
            Write40(value.Length);
            Write(value);
        }

        /// <summary>
        /// Writes opaque 48 bit data.
        /// </summary>
        /// <param name="value">The data.</param>
        public void WriteOpaque48(byte[] value)
        {
            Write48(value.Length);
            Write(value);
        }

        /// <summary>
        /// Writes opaque 56 bit data.
        /// </summary>
        /// <param name="value">The data.</param>
        public void WriteOpaque56(byte[] value)
        {
            Write56(value.Length);
            Write(value);
        }

        /// <summary>
        /// Writes opaque 64 bit data.
        /// </summary>
        /// <param name="value">The data.</param>
        public void WriteOpaque64(byte[] value)
        {
            Write64(value.Length);
            Write(value);
        }

        /// <summary>
        /// Reads a fixed length buffer.
        /// </summary>
        /// <param name="length">The length.</param>
        /// <returns>The data.</returns>
        public byte[] Read(int length)
        {
            // A short read at the end of the file returns a shorter array instead of throwing.
            // Callers must check the returned length.
            byte[] data = new byte[length];
            int dataLength = this.File.Read(data, 0, length);
            if (dataLength != length)
            {
                // The array is trimmed to the bytes actually read, so it may be empty at the end
                // of the file.
                data = BitAssistant.SubArray(data, 0, dataLength);
            }
            return data;
        }

        /// <summary>
        /// Reads a 1 byte integer.
        /// </summary>
        /// <returns>The integer.</returns>
        public int Read8()
        {
            byte[] byteData = new byte[1];
            // The read count is not checked. At the end of the file the buffer stays zero and 0 is
            // returned.
            this.File.Read(byteData, 0, 1);
            return byteData[0];
        }

        /// <summary>
        /// Reads a 2 byte integer.
        /// </summary>
        /// <returns>The integer.</returns>
        public int Read16()
        {
            return Binary.FromBytes16(GetValue32(2), LittleEndian ? 0 : 2, LittleEndian);
        }

        /// <summary>
        /// Reads a 3 byte integer.
        /// </summary>
        /// <returns>The integer.</returns>
        public int Read24()
        {
            return Binary.FromBytes24(GetValue32(3), LittleEndian ? 0 : 1, LittleEndian);
        }

        /// <summary>
        /// Reads a 4 byte long.
        /// </summary>
        /// <returns>The long.</returns>
        public long Read32()
        {
            return Binary.FromBytes32(GetValue64(4), LittleEndian ? 0 : 4, LittleEndian);
        }

        /// <summary>
        /// Reads a 5 byte long.
        /// </summary>
        /// <returns>The long.</returns>
        public long Read40()
        {
            return Binary.FromBytes40(GetValue64(5), LittleEndian ? 0 : 3, LittleEndian);
        }

        /// <summary>
        /// Reads a 6 byte long.
        /// </summary>
        /// <returns>The long.</returns>
        public long Read48()
        {
            return Binary.FromBytes48(GetValue64(6), LittleEndian ? 0 : 2, LittleEndian);
        }

        /// <summary>
        /// Reads a 7 byte long.
        /// </summary>
        /// <returns>The long.</returns>
        public long Read56()
        {
            return Binary.FromBytes56(GetValue64(7), LittleEndian ? 0 : 1, LittleEndian);
        }

        /// <summary>
        /// Reads an 8 byte long.
        /// </summary>
        /// <returns>The long.</returns>
        public long Read64()
        {
            return Binary.FromBytes64(GetValue64(8), 0, LittleEndian);
        }

        /// <summary>
        /// Reads opaque 8 bit data.
        /// </summary>
        /// <returns>The data.</returns>
        public byte[] ReadOpaque8()
        {
            // The prefix comes from Read8, which returns 0 to 255, or 0 at the end of the file.
            int length = Read8();
            if (length < 0) { return null; }
            return Read(length);
        }

        /// <summary>
        /// Reads opaque 16 bit data.
        /// </summary>
        /// <returns>The data.</returns>
        public byte[] ReadOpaque16()
        {
            int length = Read16();
            if (length < 0) { return null; }
            return Read(length);
        }

        /// <summary>
        /// Reads opaque 24 bit data.
        /// </summary>
        /// <returns>The data.</returns>
        public byte[] ReadOpaque24()
        {
            int length = Read24();
            if (length < 0) { return null; }
            return Read(length);
        }

        /// <summary>
        /// Reads opaque 32 bit data.
        /// </summary>
        /// <returns>The data.</returns>
        public byte[] ReadOpaque32()
        {
            // A 4-byte length above int.MaxValue becomes negative after the cast and yields null.
            int length = (int)Read32();
            if (length < 0) { return null; }
            return Read(length);
        }

        /// <summary>
        /// Writes a binary buffer at a location.
        /// </summary>
        /// <param name="location">The location.</param>
        /// <param name="value">The data.</param>
        public void WriteTo(int location, byte[] value)
        {
            // The position is taken from the start of the file. The underlying stream restores the
            // current position afterwards, so sequential writes continue where they left off.
            this.File.WriteTo(location, value, 0, value.Length);
        }
        /// <summary>
        /// Writes a 1 byte integer at a location.
        /// </summary>
        /// <param name="location">The location.</param>
        /// <param name="value">The value.</param>
        public void Write8To(int location, int value)
        {
            // As with Write8, only the low 8 bits of value are stored.
            WriteTo(location, new byte[] { (byte)value });
        }

        /// <summary>
        /// Writes a 2 byte integer at a location.
        /// </summary>
        /// <param name="location">The location.</param>
        /// <param name="value">The value.</param>
        public void Write16To(int location, int value)
        {
            WriteTo(location, Binary.ToBytes16(value, LittleEndian));
        }

        /// <summary>
        /// Writes a 3 byte integer at a location.
        /// </summary>
        /// <param name="location">The location.</param>
        /// <param name="value">The value.</param>
        public void Write24To(int location, int value)
        {
            WriteTo(location, Binary.ToBytes24(value, LittleEndian));
        }

        /// <summary>
        /// Writes a 4 byte long at a location.
        /// </summary>
        /// <param name="location">The location.</param>
        /// <param name="value">The value.</param>
        public void Write32To(int location, long value)
        {
            WriteTo(location, Binary.ToBytes32(value, LittleEndian));
        }

        /// <summary>
        /// Writes a 5 byte long at a location.
        /// </summary>
        /// <param name="location">The location.</param>
        /// <param name="value">The value.</param>
        public void Write40To(int location, long value)
        {
            WriteTo(location, Binary.ToBytes40(value, LittleEndian));
        }

        /// <summary>
        /// Writes a 6 byte long at a location.
        /// </summary>
        /// <param name="location">The location.</param>
        /// <param name="value">The value.</param>
        public void Write48To(int location, long value)
        {
            WriteTo(location, Binary.ToBytes48(value, LittleEndian));
        }

        /// <summary>
        /// Writes a 7 byte long at a location.
        /// </summary>
        /// <param name="location">The location.</param>
        /// <param name="value">The value.</param>
        public void Write56To(int location, long value)
        {
            WriteTo(location, Binary.ToBytes56(value, LittleEndian));
        }

        /// <summary>
        /// Writes an 8 byte long at a location.
        /// </summary>
        /// <param name="location">The location.</param>
        /// <param name="value">The value.</param>
        public void Write64To(int location, long value)
        {
            WriteTo(location, Binary.ToBytes64(value, LittleEndian));
        }

        /// <summary>
        /// Writes opaque 8 bit data at a location.
        /// </summary>
        /// <param name="location">The location.</param>
        /// <param name="value">The data.</param>
        public void WriteOpaque8To(int location, byte[] value)
        {
            Write8To(location, value.Length);
            // The data starts right after the 1-byte prefix. The offset added to location must
            // equal the prefix width.
            WriteTo(location + 1, value);
        }

        /// <summary>
        /// Writes opaque 16 bit data at a location.
        /// </summary>
        /// <param name="location">The location.</param>
        /// <param name="value">The data.</param>
        public void WriteOpaque16To(int location, byte[] value)
        {
            Write16To(location, value.Length);
            // The data follows the 2-byte prefix at location + 2.
            WriteTo(location + 2, value);
        }

        /// <summary>
        /// Writes opaque 24 bit data at a location.
        /// </summary>
        /// <param name="location">The location.</param>
        /// <param name="value">The data.</param>
        public void WriteOpaque24To(int location, byte[] value)
        {
            Write24To(location, value.Length);
            // The data follows the 3-byte prefix at location + 3.
            WriteTo(location + 3, value);
        }

        /// <summary>
        /// Writes opaque 32 bit data at a location.
        /// </summary>
        /// <param name="location">The location.</param>
        /// <param name="value">The data.</param>
        public void WriteOpaque32To(int location, byte[] value)
        {
            Write32To(location, value.Length);
            // The data follows the 4-byte prefix at location + 4.
            WriteTo(location + 4, value);
        }

        /// <summary>
        /// Writes opaque 40 bit data at a location.
        /// </summary>
        /// <param name="location">The location.</param>
        /// <param name="value">The data.</param>
        public void WriteOpaque40To(int location, byte[] value)
        {
            Write40To(location, value.Length);
            // The data follows the 5-byte prefix at location + 5.
            WriteTo(location + 5, value);
        }

        /// <summary>
        /// Writes opaque 48 bit data at a location.
        /// </summary>
        /// <param name="location">The location.</param>
        /// <param name="value">The data.</param>
        public void WriteOpaque48To(int location, byte[] value)
        {
            Write48To(location, value.Length);
            // The data follows the 6-byte prefix at location + 6.
            WriteTo(location + 6, value);
        }

        /// <summary>
        /// Writes opaque 56 bit data at a location.
        /// </summary>
        /// <param name="location">The location.</param>
        /// <param name="value">The data.</param>
        public void WriteOpaque56To(int location, byte[] value)
        {
            Write56To(location, value.Length);
            // The data follows the 7-byte prefix at location + 7.
            WriteTo(location + 7, value);
        }

        /// <summary>
        /// Writes opaque 64 bit data at a location.
        /// </summary>
        /// <param name="location">The location.</param>
        /// <param name="value">The data.</param>
        public void WriteOpaque64To(int location, byte[] value)
        {
            Write64To(location, value.Length);
            // The data follows the 8-byte prefix at location + 8.
            WriteTo(location + 8, value);
        }
    }
}
