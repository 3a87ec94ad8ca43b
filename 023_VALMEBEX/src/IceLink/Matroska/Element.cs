using System;
using System.Text;

namespace VALMEBEX.IceLink.Matroska
{
	/// <summary>
	/// A Matroska element
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public abstract class Element
	{
		/// <summary>
		/// The ID of the element
		/// </summary>
		public abstract byte[] Id { get; }

		/// <summary>
		/// The data bits mask
		/// </summary>
		private static long[] DataBitsMask = new long[] {
			BitAssistant.LeftShiftLong(1, 0) - 1,
			BitAssistant.LeftShiftLong(1, 7) - 1,
			BitAssistant.LeftShiftLong(1, 14) - 1,
			BitAssistant.LeftShiftLong(1, 21) - 1,
			BitAssistant.LeftShiftLong(1, 28) - 1,
			BitAssistant.LeftShiftLong(1, 35) - 1,
			BitAssistant.LeftShiftLong(1, 42) - 1,
			BitAssistant.LeftShiftLong(1, 49) - 1,
			BitAssistant.LeftShiftLong(1, 56) - 1
		};

		private static DateTime RelativeDateUtc = new DateTime(2001, 1, 1, 0, 0, 0);
		private static int TicksPerNano = 100;

		/// <summary>
		/// Gets the serialized bytes of this element
		/// </summary>
		/// <returns></returns>
		abstract protected byte[] GetInnerBytes();

		/// <summary>
		/// Gets or sets whether to write default values
		/// </summary>
		public bool WriteDefaultValues
		{
			get;
			set;
		}

		/// <summary>
		/// Gets or sets the length of the size
		/// </summary>
		public int SizeLength
		{
			get;
			set;
		}

		/// <summary>
		/// Gets the length of the serialized element
		/// </summary>
		public int Length
		{
			get;
			private set;
		}

		/// <summary>
		/// Gets the size of the element data
		/// </summary>
		public int Size
		{
			get;
			private set;
		}

		/// <summary>
		/// Gets the serialized bytes of this element
		/// </summary>
		/// <returns></returns>
		public byte[] GetBytes()
		{
			// The size length is cleared while the inner bytes are built, so child fields pick
			// their own minimal size width; only this element's own size uses the configured
			// SizeLength.
			var sizeLength = this.SizeLength;
			this.SizeLength = 0;
			var data = GetInnerBytes();
			this.SizeLength = sizeLength;

			var stream = new ByteOutputStream();
			// Size is the length of the data only, while Length also counts the ID and size bytes,
			// e.g. a 2-byte ID, a 1-byte size and 10 data bytes give Size 10 and Length 13.
			this.Size = data.Length;
			Write(data, Id, stream);
			Length = stream.Size;
			return stream.ToArray();
		}

		/// <summary>
		/// Serializes a variable integer
		/// </summary>
		/// <param name="value">The value to serialize</param>
		/// <returns></returns>
		public static byte[] SerializeVariableInteger(long value)
		{
			return SerializeVariableInteger(value, 0);
		}

        /// <summary>
        /// Serializes a variable integer
        /// </summary>
        /// <param name="value">The value to serialize</param>
        /// <param name="length">The length to use</param>
        /// <returns></returns>
        public static byte[] SerializeVariableInteger(long value, int length)
        {
            // With length 0 the shortest width is chosen whose mask holds the value: each byte
            // adds 7 payload bits, so 126 fits in 1 byte but 127 needs 2, because all payload bits
            // set is the reserved unknown-size marker.
            if (length == 0)
            {
                length = 1;
                while (Element.DataBitsMask[length] <= value)
                    length++;
            }

            // The marker bit sits just above the payload bits, e.g. value 5 at length 2 becomes
            // 0x4005; an explicit length too small for the value leaves the marker mixed into the
            // high bits.
            var mark = BitAssistant.LeftShiftLong(1, 7 * length);
            var markValue = value | mark;
            var bytes = new byte[length];
            var tempValue = markValue;
            for (int i = length - 1; i >= 0; i--)
            {
                bytes[i] = (byte)(tempValue & 0xFF);
                tempValue = BitAssistant.RightShiftLong(tempValue, 8);
            }
            return bytes;
        }

        /// <summary>
        /// Writes a variable-length integer value to the stream
        /// </summary>
        /// <param name="value">The value to write</param>
        /// <param name="stream">The stream</param>
        protected void WriteVariableInteger(long value, ByteOutputStream stream)
        {
            WriteVariableInteger(value, stream, 0);
        }

        /// <summary>
        /// Writes a variable-length integer value to the stream
        /// </summary>
        /// <param name="value">The value to write</param>
        /// <param name="stream">The stream</param>
        /// <param name="length">The length of the serialized value (0 to signify automatic, max 8)</param>
        protected void WriteVariableInteger(long value, ByteOutputStream stream, int length)
        {
            var bytes = SerializeVariableInteger(value, length);
            stream.WriteBuffer(bytes, 0, bytes.Length);
        }

        /// <summary>
        /// Deserializes a variable-length integer value from a set of bytes
        /// </summary>
        /// <param name="bytes">The byte array</param>
        /// <param name="offset">The offset</param>
        /// <param name="offsetPlus">The new offset</param>
        /// <returns>The deserialized value</returns>
        public static long ReadVariableInteger(byte[] bytes, int offset, out int offsetPlus)
        {
            long value = 0;
            int length = 0;
            var firstByte = bytes[offset];
            // The count of leading zero bits in the first byte gives the total width; only widths
            // 1 to 4 are handled, and any other first byte yields 0 with the offset not advanced.
            if ((firstByte & 0x80) == 0x80)
            {
                length = 1;
                value = (bytes[offset] & 0x7F);
            }
            else if ((firstByte & 0x40) == 0x40)
            {
                length = 2;
                var subBytes = BitAssistant.SubArray(bytes, offset, length);
                // The marker bit is cleared on a copy, so the caller's buffer is left as it was.
                subBytes[0] &= 0x3F;
                value = Binary.FromBytes16(subBytes, 0, false);
            }
            else if ((firstByte & 0x20) == 0x20)
            {
                length = 3;
                var subBytes = BitAssistant.SubArray(bytes, offset, length);
                subBytes[0] &= 0x1F;
                value = Binary.FromBytes24(subBytes, 0, false);
            }
            else if ((firstByte & 0x10) == 0x10)
            {
                length = 4;
                var subBytes = BitAssistant.SubArray(bytes, offset, length);
                subBytes[0] &= 0x0F;
                value = Binary.FromBytes32(subBytes, 0, false);
            }
            offsetPlus = offset + length;
            return value;
        }

		/// <summary>
		/// Writes an unsigned integer value to the stream
		/// </summary>
		/// <param name="value">The value to write</param>
		/// <param name="id">The ID</param>
		/// <param name="stream">The stream</param>
		protected void WriteUnsignedInteger(long value, byte[] id, ByteOutputStream stream)
		{
			int length = 0;
			long mask = Int64.MaxValue;
			// The byte count grows until the mask passes all set bits, e.g. 300 needs 2 bytes;
			// zero gives an empty payload, which ReadUnsignedInteger turns back into 0.
			while (((value & mask) != 0) && (length < 8))
			{
				length++;
				mask = BitAssistant.LeftShiftLong(mask, 8);
			}
			var bytes = new byte[length];
			var tempValue = value;
			for (int i = length - 1; i >= 0; i--)
			{
				bytes[i] = (byte)(tempValue & 0xFF);
				tempValue = BitAssistant.RightShiftLong(tempValue, 8);
			}
			Write(bytes, id, stream);
		}

		/// <summary>
		/// Deserializes an unsigned integer value from a set of bytes
		/// </summary>
		/// <param name="value">The serialized bytes</param>
		/// <returns>The deserialized value</returns>
		public static long ReadUnsignedInteger(byte[] value)
		{
			// Payloads longer than 8 bytes, and empty payloads, both read as 0 rather than
			// failing.
			if (value.Length == 1)
				return value[0];
			else if (value.Length == 2)
				return Binary.FromBytes16(value, 0, false);
			else if (value.Length == 3)
				return Binary.FromBytes24(value, 0, false);
			else if (value.Length == 4)
				return Binary.FromBytes32(value, 0, false);
			else if (value.Length == 5)
				return Binary.FromBytes40(value, 0, false);
			else if (value.Length == 6)
				return Binary.FromBytes48(value, 0, false);
			else if (value.Length == 7)
				return Binary.FromBytes56(value, 0, false);
			else if (value.Length == 8)
				return Binary.FromBytes64(value, 0, false);
			else
				return 0;
		}

		/// <summary>
		/// Writes a signed integer value to the stream
		/// </summary>
		/// <param name="value">The value to write</param>
		/// <param name="id">The ID</param>
		/// <param name="stream">The stream</param>
		protected void WriteSignedInteger(long value, byte[] id, ByteOutputStream stream)
		{
			// Zero is written with no payload bytes; otherwise bytes are added until the bits
			// above the current byte match the sign.
			var length = value == 0 ? 0 : 1;
			long mask = ~0x7FL;
			long cmp = value < 0 ? mask : 0;
			while ((length < 8) && ((mask & value) != cmp))
			{
				length++;
				mask = BitAssistant.LeftShiftLong(mask, 8);
				cmp = BitAssistant.LeftShiftLong(cmp, 8);
			}
			var bytes = new byte[length];
			var tempValue = value;
			for (int i = length - 1; i >= 0; i--)
			{
				bytes[i] = (byte)(tempValue & 0xFF);
				tempValue = BitAssistant.RightShiftLong(tempValue, 8);
			}
			Write(bytes, id, stream);
		}

		/// <summary>
		/// Deserializes a signed integer value from a set of bytes
		/// </summary>
		/// <param name="value">The serialized bytes</param>
		/// <returns>The deserialized value</returns>
		public static long ReadSignedInteger(byte[] value)
		{
			if (value.Length == 1)
			{
				var n = value[0];
				return n > 0x7F ? n - 0x100 : n;
			}
			else if (value.Length == 2)
			{
				var n = Binary.FromBytes16(value, 0, false);
				return n > 0x7FFF ? n - 0x10000 : n;
			}
			else if (value.Length == 3)
			{
				var n = Binary.FromBytes24(value, 0, false);
				return n > 0x7FFFFF ? n - 0x1000000 : n;
			}
			else if (value.Length == 4)
			{
				var n = Binary.FromBytes32(value, 0, false);
				return n > 0x7FFFFFFF ? n - 0x100000000 : n;
			}
			else if (value.Length == 5)
			{
				var n = Binary.FromBytes40(value, 0, false);
				return n > 0x7FFFFFFFFF ? n - 0x10000000000 : n;
			}
			else if (value.Length == 6)
			{
				var n = Binary.FromBytes48(value, 0, false);
				return n > 0x7FFFFFFFFFFF ? n - 0x1000000000000 : n;
			}
			else if (value.Length == 7)
			{
				var n = Binary.FromBytes56(value, 0, false);
				return n > 0x7FFFFFFFFFFFFF ? n - 0x100000000000000 : n;
			}
			else if (value.Length == 8)
			{
				var n = Binary.FromBytes64(value, 0, false);
				return n;
			}
			return 0;
		}

		/// <summary>
		/// Writes a boolean value to the stream
		/// </summary>
		/// <param name="value">The value to write</param>
		/// <param name="id">The ID</param>
		/// <param name="stream">The stream</param>
		protected void WriteBool(bool value, byte[] id, ByteOutputStream stream)
		{
			// Only 1 reads back as true; any other stored value reads as false.
			WriteUnsignedInteger(value ? 1 : 0, id, stream);
		}

		/// <summary>
		/// Deserializes a boolean value from a set of bytes
		/// </summary>
		/// <param name="value">The serialized bytes</param>
		/// <returns>The deserialized value</returns>
		public static bool ReadBool(byte[] value)
		{
			return ReadUnsignedInteger(value) == 1;
		}

		/// <summary>
		/// Writes a floating-point value to the stream
		/// </summary>
		/// <param name="value">The value to write</param>
		/// <param name="id">The ID</param>
		/// <param name="stream">The stream</param>
		protected void WriteFloat(float value, byte[] id, ByteOutputStream stream)
		{
			Write(BitAssistant.ConvertSingleToBytes(value, false), id, stream);
		}

		/// <summary>
		/// Deserializes a floating-point value from a set of bytes
		/// </summary>
		/// <param name="value">The serialized bytes</param>
		/// <returns>The deserialized value</returns>
		public static float ReadFloat(byte[] value)
		{
			return BitAssistant.ConvertBytesToSingle(value, 0, false);
		}

		/// <summary>
		/// Writes a floating-point value to the stream
		/// </summary>
		/// <param name="value">The value to write</param>
		/// <param name="id">The ID</param>
		/// <param name="stream">The stream</param>
		protected void WriteDouble(double value, byte[] id, ByteOutputStream stream)
		{
			Write(BitAssistant.ConvertDoubleToBytes(value, false), id, stream);
		}

		/// <summary>
		/// Deserializes a floating-point value from a set of bytes
		/// </summary>
		/// <param name="value">The serialized bytes</param>
		/// <returns>The deserialized value</returns>
		public static double ReadDouble(byte[] value)
		{
			return BitAssistant.ConvertBytesToDouble(value, 0, false);
		}

		/// <summary>
		/// Writes a date value to the stream
		/// </summary>
		/// <param name="value">The value to write</param>
		/// <param name="id">The ID</param>
		/// <param name="stream">The stream</param>
		protected void WriteDate(DateTime value, byte[] id, ByteOutputStream stream)
		{
			// Dates are stored as nanoseconds from the 2001-01-01 base time, each tick being 100
			// ns; ReadDate divides by the same factor, so whole ticks survive the round trip.
			long nanos = (value.Ticks - RelativeDateUtc.Ticks) * TicksPerNano;
			Write(Binary.ToBytes64(nanos, false), id, stream);
		}

		/// <summary>
		/// Deserializes a date value from a set of bytes
		/// </summary>
		/// <param name="value">The serialized bytes</param>
		/// <returns>The deserialized value</returns>
		public static DateTime ReadDate(byte[] value)
		{
			long nanos = Binary.FromBytes64(value, 0, false);
			return new DateTime(RelativeDateUtc.Ticks + nanos / TicksPerNano);
		}

		/// <summary>
		/// Writes a string value to the stream
		/// </summary>
		/// <param name="value">The value to write</param>
		/// <param name="id">The ID</param>
		/// <param name="stream">The stream</param>
		protected void WriteString(string value, byte[] id, ByteOutputStream stream)
		{
			Write(Encoding.UTF8.GetBytes(value), id, stream);
		}

		/// <summary>
		/// Deserializes a string value from a set of bytes
		/// </summary>
		/// <param name="value">The serialized bytes</param>
		/// <returns>The deserialized value</returns>
		public static string ReadString(byte[] value)
		{
            return Encoding.UTF8.GetString(value, 0, value.Length);
		}

		/// <summary>
		/// Writes a UTF-8 string value to the stream
		/// </summary>
		/// <param name="value">The value to write</param>
		/// <param name="id">The ID</param>
		/// <param name="stream">The stream</param>
		protected void WriteUtf8(string value, byte[] id, ByteOutputStream stream)
		{
			Write(Encoding.UTF8.GetBytes(value), id, stream);
		}

		/// <summary>
		/// Deserializes a UTF-8 string value from a set of bytes
		/// </summary>
		/// <param name="value">The serialized bytes</param>
		/// <returns>The deserialized value</returns>
		public static string ReadUtf8(byte[] value)
		{
            return Encoding.UTF8.GetString(value, 0, value.Length);
		}

		/// <summary>
		/// Writes a GUID to the stream
		/// </summary>
		/// <param name="value">The value to write</param>
		/// <param name="id">The ID</param>
		/// <param name="stream">The stream</param>
		protected void WriteGuid(Guid value, byte[] id, ByteOutputStream stream)
		{
			Write(value.ToByteArray(), id, stream);
		}

		/// <summary>
		/// Deserializes a GUID from a set of bytes
		/// </summary>
		/// <param name="value">The serialized bytes</param>
		/// <returns>The deserialized value</returns>
		public static Guid ReadGuid(byte[] value)
		{
			return new Guid(value);
		}

		/// <summary>
		/// Writes a set of bytes to the stream
		/// </summary>
		/// <param name="value">The bytes to write</param>
		/// <param name="id">The ID</param>
		/// <param name="stream">The stream</param>
		protected void Write(byte[] value, byte[] id, ByteOutputStream stream)
		{
			stream.WriteBuffer(id);
			// The size prefix uses SizeLength when it is non-zero and the shortest fitting width
			// when it is 0.
			WriteVariableInteger(value.Length, stream, SizeLength);
			stream.WriteBuffer(value);
		}

        /// <summary>
        /// Deserializes an ID from a set of bytes
        /// </summary>
        /// <param name="bytes">The byte array</param>
        /// <param name="offset">The offset</param>
        /// <param name="offsetPlus">The new offset</param>
        /// <returns>The ID bytes, or null if no ID was found</returns>
        public static byte[] ReadId(byte[] bytes, int offset, out int offsetPlus)
        {
            int length = 0;
            var firstByte = bytes[offset];
            if ((firstByte & 0x80) == 0x80)
            {
                length = 1;
            }
            else if ((firstByte & 0x40) == 0x40)
            {
                length = 2;
            }
            else if ((firstByte & 0x20) == 0x20)
            {
                length = 3;
            }
            else if ((firstByte & 0x10) == 0x10)
            {
                length = 4;
            }
            // Only widths 1 to 4 are recognised; for any other first byte null is returned and the
            // offset stays put, so callers comparing the ID see no match.
            offsetPlus = offset;
            if (length > 0)
            {
                offsetPlus += length;
                return BitAssistant.SubArray(bytes, offset, length);
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Deserializes a value from a set of bytes
        /// </summary>
        /// <param name="bytes">The byte array</param>
        /// <param name="offset">The offset</param>
        /// <param name="offsetPlus">The new offset</param>
        /// <returns>The value bytes</returns>
        public static byte[] ReadValue(byte[] bytes, int offset, out int offsetPlus)
        {
            long length = -1;
            var firstByte = bytes[offset];
            if ((firstByte & 0x80) == 0x80)
            {
                length = firstByte & 0x7F;
                offset += 1;
                // A size whose payload bits are all ones means unknown size, and the value is
                // taken to run to the end of the buffer.
                if (length == 0x7F)
                    length = bytes.Length - offset;
            }
            else if ((firstByte & 0x40) == 0x40)
            {
                length = Binary.FromBytes16(bytes, offset, false) & 0x3FFF;
                offset += 2;
                if (length == 0x3FFF)
                    length = bytes.Length - offset;
            }
            else if ((firstByte & 0x20) == 0x20)
            {
                length = Binary.FromBytes24(bytes, offset, false) & 0x1FFFFF;
                offset += 3;
                if (length == 0x1FFFFF)
                    length = bytes.Length - offset;
            }
            else if ((firstByte & 0x10) == 0x10)
            {
                length = Binary.FromBytes32(bytes, offset, false) & 0x0FFFFFFF;
                offset += 4;
                if (length == 0x0FFFFFFF)
                    length = bytes.Length - offset;
            }
            else if ((firstByte & 0x08) == 0x08)
            {
                length = Binary.FromBytes40(bytes, offset, false) & 0x07FFFFFFFF;
                offset += 5;
                if (length == 0x07FFFFFFFF)
                    length = bytes.Length - offset;
            }
            else if ((firstByte & 0x04) == 0x04)
            {
                length = Binary.FromBytes48(bytes, offset, false) & 0x03FFFFFFFFFF;
                offset += 6;
                if (length == 0x03FFFFFFFFFF)
                    length = bytes.Length - offset;
            }
            else if ((firstByte & 0x02) == 0x02)
            {
                length = Binary.FromBytes56(bytes, offset, false) & 0x01FFFFFFFFFFFF;
                offset += 7;
                if (length == 0x01FFFFFFFFFFFF)
                    length = bytes.Length - offset;
            }
            else if ((firstByte & 0x01) == 0x01)
            {
                length = Binary.FromBytes64(bytes, offset, false) & 0x00FFFFFFFFFFFFFF;
                offset += 8;
                if (length == 0x00FFFFFFFFFFFFFF)
                    length = bytes.Length - offset;
            }

            offsetPlus = offset;
            // A declared size that runs past the buffer, or a first byte with no marker bit,
            // throws here rather than reading beyond the array.
            if (length < 0 || offset > bytes.Length || length > bytes.Length - offset)
            {
                throw new Exception("Invalid Matroska element size.");
            }
            offsetPlus += (int)length;
            return BitAssistant.SubArray(bytes, offset, (int)length);
        }

		/// <summary>
		/// Compares two byte arrays
		/// </summary>
		/// <param name="bytes1">The first byte array</param>
		/// <param name="bytes2">The second byte array</param>
		/// <returns>True if comparison succeeds, false otherwise</returns>
		public static bool Compare(byte[] bytes1, byte[] bytes2)
		{
			// Two nulls count as equal, so a null ID from ReadId matches only a null reference.
			if (bytes1 == null && bytes2 == null)
			{
				return true;
			}
			else if (bytes1 == null || bytes2 == null)
			{
				return false;
			}

			if (bytes1.Length != bytes2.Length)
				return false;
			for (int i = 0; i < bytes1.Length; i++)
			{
				if (bytes1[i] != bytes2[i])
					return false;
			}
			return true;
		}
	}
}
