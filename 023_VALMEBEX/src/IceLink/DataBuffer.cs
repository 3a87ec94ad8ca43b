namespace VALMEBEX.IceLink
{
	/// <summary>
	/// Represents a byte array. This is often used in IceLink media processors.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
    public class DataBuffer
	{
		// ***********************
		// ***** INNER VALUES *****
		// ***********************

		protected byte[] InnerData { get; set; }

		/// <summary>
		/// Byte order only affects the reads and writes that pass LittleEndian through. The 1 to 8
		/// bit and single-byte calls ignore it.
		/// </summary>
		public bool LittleEndian { get; set; }

        /// <summary>
        /// The base buffer is never a subset. A subclass can override this.
        /// </summary>
        public virtual bool IsSubset
        {
            get
            {
                return false;
            }
 	    }

        /// <summary>
        /// The base buffer reports not pooled. This flag decides whether Resize may reallocate and
        /// whether Subset returns a linked DataBufferSubset.
        /// </summary>
        public virtual bool IsPooled
        {
            get
            {
                return false;
            }
        }

		/// <summary>
		/// Gets the underlying byte array.
		/// </summary>
		public virtual byte[] Data
		{
			get
			{
				// InnerData is null only when a subclass clears it or when FromJson never sees a
				// "data" property. Any access through Data then fails here instead of deeper
				// inside a copy.
				if (InnerData == null)
				{
					throw new System.Exception("This data buffer has been invalidated.");
				}
				return InnerData;
			}
		}

		/// <summary>
		/// Gets the offset index into the underlying byte array.
		/// </summary>
		public int Index { get; protected internal set; }

		/// <summary>
		/// Gets the length of this buffer.
		/// </summary>
		public int Length { get; protected internal set; }

		// *************************
		// ***** PUBLIC METHODS *****
		// *************************

		/// <summary>
		/// Allocate a buffer with a specific length.
        /// Data is allocated using big-endian byte order.
		/// </summary>
		/// <param name="count">The length of the buffer.</param>
		public static DataBuffer Allocate(int count)
		{
			// The parameterless overload always uses big-endian byte order.
			return DataBuffer.Allocate(count, false);
		}

		/// <summary>
		/// Allocate a buffer with a specific length.
		/// Data is allocated using the given byte order.
		/// </summary>
		/// <param name="count">The length of the buffer.</param>
		/// <param name="littleEndian">Indicates whether this method should allocate the buffer to support little-endian byte order versus big-endian byte order.</param>
		public static DataBuffer Allocate(int count, bool littleEndian)
		{
			// Allocates a fresh zeroed array, so the buffer shares storage with nothing.
			return DataBuffer.Wrap(new byte[count], littleEndian);
		}

		/// <summary>
		/// Wrap an existing byte array.
		/// Data is assumed to be in big-endian byte order.
		/// </summary>
		/// <param name="data">A byte array.</param>
		public static DataBuffer Wrap(byte[] data)
		{
			// Uses index 0 and length -1, so the whole array is wrapped in big-endian order.
			return DataBuffer.Wrap(data, 0, -1, false);
		}

		/// <summary>
		/// Wrap an existing byte array.
		/// Data is assumed to be in the given byte order.
		/// </summary>
		/// <param name="data">A byte array.</param>
		/// <param name="littleEndian">Indicates whether the buffer is in little-endian byte order versus big-endian byte order.</param>
		public static DataBuffer Wrap(byte[] data, bool littleEndian)
		{
			return DataBuffer.Wrap(data, 0, -1, littleEndian);
		}

		/// <summary>
		/// Wrap an existing byte array.
		/// Data is assumed to be in big-endian byte order.
		/// </summary>
		/// <param name="data">A byte array</param>
		/// <param name="index">An offset index in the byte array.</param>
		public static DataBuffer Wrap(byte[] data, int index)
		{
			return DataBuffer.Wrap(data, index, -1, false);
		}

		/// <summary>
		/// Wrap an existing byte array.
		/// Data is assumed to be in the given byte order.
		/// </summary>
		/// <param name="data">A byte array.</param>
		/// <param name="index">An offset index in the byte array.</param>
		/// <param name="littleEndian">Indicates whether the buffer is in little-endian byte order versus big-endian byte order.</param>
		public static DataBuffer Wrap(byte[] data, int index, bool littleEndian)
		{
			return DataBuffer.Wrap(data, index, -1, littleEndian);
		}

		/// <summary>
		/// Wrap an existing byte array.
		/// Data is assumed to be in big-endian byte order.
		/// </summary>
		/// <param name="data">A byte array</param>
		/// <param name="index">An offset index in the byte array.</param>
		/// <param name="length">A length in the byte array.</param>
		public static DataBuffer Wrap(byte[] data, int index, int length)
		{
			return DataBuffer.Wrap(data, index, length, false);
		}

		/// <summary>
		/// Wrap an existing byte array.
		/// Data is assumed to be in the given byte order.
		/// </summary>
		/// <param name="data">A byte array.</param>
		/// <param name="index">An offset index in the byte array.</param>
		/// <param name="length">A length in the byte array.</param>
		/// <param name="littleEndian">Indicates whether the buffer is in little-endian byte order versus big-endian byte order.</param>
		public static DataBuffer Wrap(byte[] data, int index, int length, bool littleEndian)
		{
			// A null array or a negative index yields null rather than an exception, so callers of
			// any Wrap overload must be ready for a null result.
			if (data == null)
			{
				return null;
			}
			if (index < 0)
			{
				return null;
			}
			// A negative length means "to the end of the array". For example, a 10-byte array
			// wrapped at index 4 with length -1 gets length 6. A non-negative length is not
			// checked against the array size here.
			if (length < 0)
			{
				length = data.Length - index;
			}
			return new DataBuffer(data, index, length, littleEndian);
		}

		/// <summary>
		/// Empty constructor used by deserialization.
		/// </summary>
		private DataBuffer() { }

		/// <summary>
		/// Stores the caller's array by reference without copying or validating it. Index and
		/// Length mark the window into that array, and every read and write offset is counted from
		/// Index.
		/// </summary>
		internal DataBuffer(byte[] data, int index, int length, bool littleEndian)
		{
			InnerData = data;
			Index = index;
			Length = length;
			LittleEndian = littleEndian;
        }

        /// <summary>
        /// When called on a pooled DataBuffer, causes the DataBuffer to keep itself so it won't be reused
        /// while you still need it. For all other DataBuffers, it is ignored and the method returns "this."
        /// </summary>
        public virtual DataBuffer Keep()
        {
            // The base buffer is not pooled, so there is nothing to hold. Subclasses may override
            // this.
            return this;
        }

        /// <summary>
        /// Same as Keep, except that it will never fail.
        /// </summary>
        public bool TryKeep()
        {
            // Any exception thrown by Keep, including one from a subclass override, is turned into
            // false.
            try
            {
                Keep();
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// When called on a pooled DataBuffer, causes the DataBuffer to return itself to its
        /// DataBufferPool. You can cause a DataBuffer to return itself to the pool only once. For
        /// all other DataBuffers, it is ignored and the method returns "this."
        /// </summary>
        public virtual DataBuffer Free()
        {
            // The base buffer has no pool to return to. Subclasses may override this.
            return this;
        }

		/// <summary>
		/// Determines whether two data buffers are equal in value.
		/// </summary>
		public static bool AreEqual(DataBuffer buffer1, DataBuffer buffer2)
		{
			// Compares window contents byte by byte, not arrays or Index values. Two buffers with
			// different Index but the same bytes are equal. A null argument throws.
			if (buffer1.Length != buffer2.Length)
			{
				return false;
			}
			for (int i = 0; i < buffer1.Length; i++)
			{
				if (buffer1.Read8(i) != buffer2.Read8(i))
				{
					return false;
				}
			}
			return true;
		}

        /// <summary>
        /// Make an empty buffer that uses accepts the usual methods, but doesn't actually have memory.
        /// </summary>
        public static DataBuffer Empty
        {
            get
            {
                // Each access allocates a new zero-length buffer, so callers never share state
                // through this property.
                return Allocate(0);
            }
        }

        /// <summary>
        /// Resizes the buffer from the last index (often used for appending data).
        /// </summary>
        /// <param name="newLength">New size of the buffer.</param>
        public virtual void Resize(int newLength)
        {
            this.Resize(newLength, -1);
        }

        /// <summary>
        /// Resizes the buffer at a specific index (often used for prepending data).
        /// </summary>
        /// <param name="newLength">New size of the buffer.</param>
        /// <param name="offset">The index offset at which to resize the buffer.</param>
        public virtual void Resize(int newLength, int offset)
        {
            this.Resize(newLength, offset, false);
        }

        public bool CanResize(int newLength, int offset)
        {
            // A buffer that is not pooled can always grow because Resize may replace its array.
            // Only pooled buffers are limited by their current array.
            if (!IsPooled)
            {
                return true; // can always resize a data buffer we don't own
            }

            // Shrinking never needs more storage, so it always succeeds.
            if (newLength - Length <= 0)
            {
                return true; // can always resize to decrease length
            }

            // These checks mirror the fit tests used in Resize for each offset case. When a check
            // fails, Resize would reach its pooled-buffer exception.
            if (offset >= Index) // if appending at the end of this data buffer
            {
                if (Index + newLength >= Data.Length)
                {
                    return false; // not large enough
                }
            }
            else if (offset < 0) // if appending at the end of this data buffer and offset is "-1minus"
            {
                if (Index + newLength > Data.Length)
                {
                    return false; // not large enough
                }
            }
            else // if prepending at the start of this data buffer
            {
                if (Index - offset + newLength >= Data.Length)
                {
                    return false; // not large enough
                }
            }

            // Reaching here means the shown fit checks passed for the current array.
            return true; // otherwise, probably large enough
        }

		/// <summary>
		/// Resizes the buffer, while specifying an index to indicate where to append data from and
		/// whether the new indices should be zeroed-out.
		/// </summary>
		/// <param name="newLength">New size of the buffer.</param>
		/// <param name="offset">The index offset at which to resize the buffer.</param>
		/// <param name="setZero">Indicates whether to zero out the data in case whatever is there is already in use.</param>
        public virtual void Resize(int newLength, int offset, bool setZero)
        {
            // left
            // [012345]
            //   [2345]
            //     [45]
            //         []
            // [0123987]
            //     [45]

            // right
            // [012345]
            // [0123456789]
            // [0123456789]
            // [0123456789]
            // [0123XXX987]

            // compute actual delta
            int delta = newLength - Length;

            // Shortening never reallocates. It only moves Index forward or stops using bytes at
            // the end, so the removed bytes stay in the shared array unless setZero clears them.
            if (delta < 0) // shortening
            {
                delta = -delta;
                // A negative offset trims from the end. Index stays put and only Length, set at
                // the bottom, shrinks.
                if (offset < 0)
                {
                    // no change to index
                    // zero-out the end
                    if (setZero)
                    {
                        BitAssistant.Set(this.Data, newLength, delta, 0);
                    }
                }
                else if (offset <= Index)
                {
                    // zero-out the beginning
                    if (setZero)
                    {
                        BitAssistant.Set(this.Data, Index, delta, 0);
                    }
                    // we have just shortened the bytes to the left -- offset index to account
                    Index += delta;
                }
                else if (offset >= Index)
                {
                    // The bytes before and after the removed span are counted, and the shorter
                    // side is moved so the copy stays small. For example, Index 0, Length 6,
                    // offset 2 and newLength 4 give delta 2, leftoverLeft 2 and leftoverRight 2.
                    int leftoverLeft = offset - Index;
                    int leftoverRight = Length - offset - delta;
                    // When the left part is shorter, it moves right by delta and Index then
                    // advances past the gap.
                    if (leftoverLeft < leftoverRight)
                    {
                        // shift the start on the right over by delta
                        BitAssistant.Copy(this.Data, Index, this.Data, Index + delta, leftoverLeft);
                        // zero-out the beginning
                        if (setZero)
                        {
                            BitAssistant.Set(this.Data, Index, delta, 0);
                        }
                        // we have just shortened the bytes to the left -- offset index to account
                        Index += delta;
                    }
                    else
                    {
                        // shift the end back by delta
                        BitAssistant.Copy(this.Data, Length - leftoverRight, this.Data, Index + leftoverLeft, leftoverRight);
                        // zero-out the end
                        if (setZero)
                        {
                            BitAssistant.Set(this.Data, newLength, delta, 0);
                        }
                    }
                }
            }
            else if (delta > 0) // lengthening
            {
                // When lengthening, a non-negative offset at or past Index takes the in-place path
                // below if the array has room past the window.
                if (offset >= Index) // append
                {
                    if (Index + newLength < Data.Length) // if the underlying data will fit
                    {
                        // shift end forward by delta
                        int leftIndex = Index + offset;
                        int rightIndex = Index + offset + delta;
                        int count = Length - offset;
                        BitAssistant.Copy(this.Data, leftIndex, this.Data, rightIndex, count);
                        // zero-out new space
                        if (setZero)
                        {
                            BitAssistant.Set(this.Data, leftIndex, delta, 0); // start, count, value
                        }
                    }
                    else
                    {
                        // A pooled buffer never gets a new array, because its array belongs to the
                        // pool. Callers can ask CanResize first to avoid this exception.
                        if (IsPooled)
                        {
                            throw new System.Exception("Cannot resize pooled data buffer.");
                        }
                        // make new data (don't need to copy and shift start)
                        byte[] newData = new byte[Index + newLength];
                        // copy start from old data
                        BitAssistant.Copy(this.Data, Index, newData, Index, offset);
                        // shift end of old data
                        int leftIndex = Index + offset;
                        int rightIndex = Index + offset + delta;
                        int count = Length - offset;
                        BitAssistant.Copy(this.Data, leftIndex, newData, rightIndex, count);
                        // write to underlying data
                        this.InnerData = newData;
                    }
                }
                else if (offset < 0)
                {
                    // This check uses <= while the other growth paths use <, so growing the window
                    // to exactly fill the array still counts as fitting here.
                    if (Index + newLength <= Data.Length) // if the underlying data will fit
                    {
                        // zero-out new space
                        if (setZero)
                        {
                            BitAssistant.Set(this.Data, Length, delta, 0);
                        }
                    }
                    else
                    {
                        if (IsPooled)
                        {
                            throw new System.Exception("Cannot resize pooled data buffer.");
                        }
                        // make new data
                        byte[] newData = new byte[Index + newLength];
                        // copy all old data
                        BitAssistant.Copy(this.Data, Index, newData, Index, Length);
                        // write to underlying data
                        this.InnerData = newData;
                    }
                }
                else
                {
                    // This branch covers an offset that is non-negative and before Index, which is
                    // the prepend case.
                    if (Index - offset + newLength < Data.Length) // if the underlying data will fit
                    {
                        // shift index to account for new bytes on the left
                        this.Index = offset;
                        // no need to zero out, as we can read them with negative indices
                    }
                    else
                    {
                        if (IsPooled)
                        {
                            throw new System.Exception("Cannot resize pooled data buffer.");
                        }
                        // make new data
                        byte[] newData = new byte[newLength];
                        // copy old data to index offset
                        int sourceIndex = Index;
                        int destinationIndex = delta;
                        BitAssistant.Copy(this.Data, sourceIndex, newData, destinationIndex, this.Length);
                        // make new data the underlying data
                        this.InnerData = newData;
                        // we have just added bytes to the left -- offset index to account
                        this.Index = 0;
                        // no need to zero out, as we can read them with negative indices
                    }
                }
            }

            // set new length
            this.Length = newLength;
        }

		/// <summary>
		/// Writes a byte array to this buffer at index 0.
		/// </summary>
		/// <param name="buffer">A byte array.</param>
		public void Write(DataBuffer buffer)
		{
			this.Write(buffer, 0);
		}

		/// <summary>
		/// Writes a byte array to this buffer at a specified offset inside this buffer.
		/// </summary>
		/// <param name="buffer">A byte array.</param>
		/// <param name="offset">The index offset to insert the value.</param>
		public void Write(DataBuffer buffer, int offset)
		{
			// Copies buffer's window into this window at offset. Unlike WriteBytes, there is no
			// check against this.Length here.
			BitAssistant.Copy(buffer.Data, buffer.Index, this.Data, this.Index + offset, buffer.Length);
		}

		/// <summary>
		/// Writes a byte array to this buffer at a specified offset inside this buffer. This method
		/// also outputs the value of the offset plus the length of the buffer.
		/// </summary>
		/// <param name="buffer">A byte array.</param>
		/// <param name="offset">The index offset to insert the value.</param>
		/// <param name="offsetPlus">Outputs a value of the offset plus the length of the buffer.</param>
		public void Write(DataBuffer buffer, int offset, out int offsetPlus)
		{
			// offsetPlus is computed from buffer.Length before the copy, giving the position right
			// after the written bytes.
			offsetPlus = offset + buffer.Length;
			this.Write(buffer, offset);
		}

		/// <summary>
		/// Writes an array of bytes to this buffer at index 0.
		/// </summary>
		/// <param name="bytes">An array of bytes</param>
		public void WriteBytes(byte[] bytes)
		{
			// Passes bytes.Length directly, so a null array throws here before any bounds check.
			this.WriteBytes(bytes, 0, bytes.Length, 0);
		}

		/// <summary>
		/// Writes an array of bytes to this buffer at a specified offset inside this buffer.
		/// </summary>
		/// <param name="bytes">An array of bytes</param>
		/// <param name="offset">The index offset to insert the value.</param>
		public void WriteBytes(byte[] bytes, int offset)
		{
			this.WriteBytes(bytes, 0, bytes.Length, offset);
		}

		/// <summary>
		/// Writes an array of bytes to this buffer at a specified offset inside this buffer.
		/// </summary>
		/// <param name="bytes">An array of bytes</param>
		/// <param name="bytesIndex">An offset index for the input array of bytes.</param>
		/// <param name="offset">The index offset to insert the value.</param>
		public void WriteBytes(byte[] bytes, int bytesIndex, int offset)
		{
			// Copies from bytesIndex to the end of the input array.
			this.WriteBytes(bytes, bytesIndex, bytes.Length - bytesIndex, offset);
		}

		/// <summary>
		/// Writes an array of bytes to this buffer at a specified offset inside this buffer.
		/// </summary>
		/// <param name="bytes">An array of bytes</param>
		/// <param name="bytesIndex">An offset index for the input array of bytes.</param>
		/// <param name="bytesLength">The length of bytes to copy from the input byte array.</param>
		/// <param name="offset">The index offset to insert the value.</param>
		public void WriteBytes(byte[] bytes, int bytesIndex, int bytesLength, int offset)
		{
			// The bound is the window Length, not the array length. For example, with Length 10,
			// writing 3 bytes at offset 8 throws even if the array has room past the window.
			if (offset + bytesLength > this.Length)
			{
				throw new System.Exception("Would write out of the allowed bounds for this data buffer.");
			}
			BitAssistant.Copy(bytes, bytesIndex, this.Data, this.Index + offset, bytesLength);
		}

		/// <summary>
		/// Writes an array of bytes to this buffer at a specified offset inside this buffer. This
		/// method also outputs the value of the offset plus the length of the buffer.
		/// </summary>
		/// <param name="bytes">An array of bytes</param>
		/// <param name="bytesIndex">An offset index for the input array of bytes.</param>
		/// <param name="bytesLength">The length of bytes to copy from the input byte array.</param>
		/// <param name="offset">The index offset to insert the value.</param>
		/// <param name="offsetPlus">Outputs a value of the offset plus the length of the buffer.</param>
		public void WriteBytes(byte[] bytes, int bytesIndex, int bytesLength, int offset, out int offsetPlus)
		{
			// offsetPlus is offset plus bytesLength, the position right after the written bytes.
			offsetPlus = offset + bytesLength;
			this.WriteBytes(bytes, bytesIndex, bytesLength, offset);
		}

		/// <summary>
		/// Copies this buffer into a newly allocated buffer.
		/// </summary>
		public DataBuffer Copy()
		{
			return this.Copy(false);
		}

		/// <summary>
		/// Copies this buffer into a new buffer, optionally taken from the pool.
		/// </summary>
		/// <param name="usePool">Indicates whether the new buffer should be taken from the pool.</param>
		public DataBuffer Copy(bool usePool)
		{
			DataBuffer copy;
			// A pooled copy is sized from Length only and takes its byte order from the pool. A
			// plain copy keeps this buffer's LittleEndian.
			if (usePool)
			{
				copy = DataBufferPool.Instance.Take(this.Length);
			}
			else
			{
				copy = DataBuffer.Allocate(this.Length, this.LittleEndian);
			}
			// The content is written at offset 0 of the new buffer, so the copy starts at its own
			// Index.
			copy.Write(this);
			return copy;
		}

		/// <summary>
		/// Clones this buffer.
		/// </summary>
		public DataBuffer Clone()
		{
			return this.Clone(this.LittleEndian);
		}

		/// <summary>
		/// Clones this buffer.
		/// </summary>
		/// <param name="littleEndian">Indicates whether the clone should be little-endian.</param>
		public DataBuffer Clone(bool littleEndian)
		{
			// Subset(0) shares the underlying array rather than copying it. Use Copy for
			// independent bytes.
			DataBuffer clone = this.Subset(0);
			clone.LittleEndian = littleEndian;
			return clone;
		}

		public virtual DataBuffer Subset(int offset)
		{
			// With only an offset, the subset runs to the end of the window.
			return this.Subset(offset, this.Length - offset);
		}
		public virtual DataBuffer Subset(int offset, int length)
		{
			// A range past the end of the window or a negative length gives null rather than an
			// exception. For example, with Length 10, Subset(8, 3) returns null.
			if (offset + length > this.Length || length < 0)
			{
				return null;
			}
            // A pooled parent gets a DataBufferSubset tied to it, so the subset stays linked to
            // the pooled parent.
            if (IsPooled)
            {
			    return new DataBufferSubset(this, this.Index + offset, length);
            }
            // The view shares this array and byte order, and its Index is absolute. For example,
            // Index 4 and Subset(2, 5) give a view with Index 6 and Length 5. Writes through
            // either buffer are visible in both.
            return new DataBuffer(this.Data, this.Index + offset, length, this.LittleEndian);
		}

		// ************************
		// ***** WRITE METHODS *****
		// ************************

		public void Set(byte value)
		{
			// Fills the whole window, leaving bytes outside it untouched.
			this.Set(value, 0, this.Length);
		}
		public void Set(byte value, int offset)
		{
			// Fills from offset to the end of the window. For example, Length 10 and offset 3 set
			// 7 bytes.
			BitAssistant.Set(this.Data, this.Index + offset, this.Length - offset, value);
		}
		public void Set(byte value, int offset, int length)
		{
			BitAssistant.Set(this.Data, this.Index + offset, length, value);
		}
		public virtual DataBuffer Append(DataBuffer buffer)
		{
			// if we have work to do
			if (buffer != null && buffer.Length > 0)
			{
				// get new length
				int newLength = this.Length + buffer.Length;
				// make sure we actually grow
				if (newLength > this.Length)
				{
					// copy old length
					int index = this.Length;
					// shift ourselves left
					this.Resize(newLength);
					// write at copied index
					this.Write(buffer, index);
					index += buffer.Length;
				}
			}
			return this;
		}
		public virtual DataBuffer Append(DataBuffer[] buffers)
		{
			if (buffers != null && buffers.Length > 0)
			{
				// The lengths are summed first so Resize runs once. A null element throws when its
				// Length is read.
				int newLength = this.Length;
				foreach (DataBuffer buffer in buffers)
				{
					newLength += buffer.Length;
				}
				// If every element is empty, nothing is resized or written.
				if (newLength > this.Length)
				{
					int index = this.Length;
					this.Resize(newLength);
					// Elements are written back to back, starting at the old end.
					foreach (DataBuffer buffer in buffers)
					{
						this.Write(buffer, index);
						index += buffer.Length;
					}
				}
			}
			return this;
		}
		public virtual DataBuffer Prepend(DataBuffer buffer)
		{
			// If at least delta unused bytes already sit before Index in the array, the window
			// just extends left with no copy. Whatever those array bytes held, possibly data seen
			// by another buffer sharing the array, is then overwritten by the write below.
			int delta = buffer.Length;
			if (delta <= this.Index)
			{
				this.Index -= delta;
				this.Length += delta;
			}
			else
			{
				// Otherwise Resize with offset 0 takes its prepend path. The write at index 0 then
				// fills the new leading bytes.
				this.Resize(this.Length + delta, 0);
			}
			int index = 0;
			// The write goes at window offset 0, which after either branch is the first prepended
			// byte.
			this.Write(buffer, index);
			index += buffer.Length;
			return this;
		}
		public virtual void Prepend(DataBuffer[] buffers)
		{
			if (buffers != null && buffers.Length > 0)
			{
				// The total of all lengths is reserved in one step so the window moves or
				// reallocates only once.
				int delta = 0;
				foreach (DataBuffer buffer in buffers)
				{
					delta += buffer.Length;
				}
				if (delta <= this.Index)
				{
					this.Index -= delta;
					this.Length += delta;
				}
				else
				{
					this.Resize(this.Length + delta, 0);
				}
				int index = 0;
				// Buffers are written in array order, so the first element ends up first in the
				// result.
				foreach (DataBuffer buffer in buffers)
				{
					this.Write(buffer, index);
					index += buffer.Length;
				}
			}
		}

		// ***********************
		// ***** READ METHODS *****
		// ***********************

		/// <summary>
		/// Converts this DataBuffer to an array of bytes. Identical to ToBytes.
		/// Use ToData to get a direct reference to the underlying array.
		/// </summary>
		/// <returns>An array of bytes representing this instance.</returns>
		public byte[] ToArray()
		{
			return this.ToBytes();
		}

		/// <summary>
		/// Converts this DataBuffer to an array of bytes.
		/// Use ToData to get a direct reference to the underlying array.
		/// </summary>
		/// <returns>An array of bytes representing this instance.</returns>
		public byte[] ToBytes()
		{
			// This makes a new array holding only the window, so later changes to this buffer do
			// not affect the result.
			byte[] bytes = new byte[this.Length];
			BitAssistant.Copy(this.Data, this.Index, bytes, 0, this.Length);
			return bytes;
		}

		/// <summary>
		/// Converts an array of bytes to a DataBuffer.
		/// </summary>
		/// <param name="bytes">An array of bytes.</param>
		/// <returns>A new DataBuffer instance based on an input array of bytes.</returns>
		public static DataBuffer FromBytes(byte[] bytes)
		{
			// Wraps without copying, so later changes to the array show through the buffer. A null
			// array gives null.
			return DataBuffer.Wrap(bytes);
		}

		/// <summary>
		/// Converts an array of bytes to a DataBuffer.
		/// </summary>
		/// <param name="bytes">An array of bytes.</param>
		/// <param name="littleEndian">Indicates whether the input byte array is little endian.</param>
		/// <returns>A new DataBuffer instance based on an input array of bytes.</returns>
		public static DataBuffer FromBytes(byte[] bytes, bool littleEndian)
		{
			return DataBuffer.Wrap(bytes, littleEndian);
		}

		/// <summary>
		/// Converts the underlying byte array to its equivalent string representation that is
		/// encoded with base 16 digits (hex).
		/// </summary>
		/// <returns>Hex string representation.</returns>
		public string ToHexString()
		{
			// Only the bytes inside the window are encoded, not the whole underlying array.
			return BitAssistant.GetHexString(this.Data, this.Index, this.Length);
		}

		/// <summary>
		/// Converts an uppercased hex string into a DataBuffer.
		/// </summary>
		/// <param name="hexString">An uppercased hex string (e.g. "09FFEA").</param>
		/// <returns>DataBuffer representation.</returns>
		public static DataBuffer FromHexString(string hexString)
		{
			// The decoded bytes are wrapped at index 0 in big-endian order.
			return DataBuffer.Wrap(BitAssistant.GetHexBytes(hexString));
		}

		/// <summary>
		/// Converts an uppercased hex string into a DataBuffer.
		/// </summary>
		/// <param name="hexString">An uppercased hex string (e.g. "09FFEA").</param>
		/// <param name="littleEndian">Indicates whether the data buffer should be little-endian.</param>
		/// <returns>DataBuffer representation.</returns>
		public static DataBuffer FromHexString(string hexString, bool littleEndian)
		{
			return DataBuffer.Wrap(BitAssistant.GetHexBytes(hexString), littleEndian);
		}

		/// <summary>
		/// Indicates whether another data buffer has the same length and value as this data buffer.
		/// This method is optimized to compare blocks of memory. This method is not constant time.
		/// </summary>
		/// <param name="buffer">Another data buffer.</param>
		/// <returns>Indicates equality.</returns>
		public bool SequenceEquals(DataBuffer buffer)
		{
			// The runtime bails immediately if the two byte arrays have different lengths.
			// It will compare entire blocks of memory using the CPU instruction cmpblk (faster
			// than datasets of types > 4 bytes) and also compare the remaining 1-3 bytes.
			
			if (this.Length != buffer.Length)
			{
				return false;
			}

			// Compare the underlying data buffers.
			return BitAssistant.SequencesAreEqual(this.Data, this.Index, buffer.Data, buffer.Index, this.Length);
		}

		/// <summary>
		/// Indicates whether another data buffer has the same length and value as this data buffer.
		/// This method is constant time for a given length.
		/// </summary>
		/// <param name="buffer">Another data buffer.</param>
		/// <returns>Indicates equality.</returns>
		public bool SequenceEqualsConstantTime(DataBuffer buffer)
		{
			// The runtime cannot optimize comparing two byte arrays in constant time. It will
			// compare each byte one-by-one and cannot bail early if the byte values do not match.
			// This operation has constant time for a given length, by design.
			
			if (this.Length != buffer.Length)
			{
				return false;
			}

			// Compare the underlying data buffers.
			return BitAssistant.SequencesAreEqualConstantTime(this.Data, this.Index, buffer.Data, buffer.Index, this.Length);
		}

		/// <summary>
		/// Writes a 1-bit binary value to this buffer at a specified offset inside this buffer and
		/// a specified bit offset. The return value indicates whether the value fit and whether the
		/// write succeeded.
		/// </summary>
		/// <param name="value">1-bit binary value.</param>
		/// <param name="offset">The index offset to insert the value.</param>
		/// <param name="bitOffset">The bit offset to insert the value.</param>
		/// <returns>Indicates whether the value fit and whether the write succeeded.</returns>
		public bool Write1(bool value, int offset, int bitOffset)
		{
			// Reports success only when Binary returns a non-null result. The 1 to 7 bit writes
			// stay inside one byte, so no byte order is passed.
			return Binary.ToBytes1(value, bitOffset, this.Data, this.Index + offset) != null;
		}

		/// <summary>
		/// Writes a 2-bit binary value to this buffer at a specified offset inside this buffer and
		/// a specified bit offset. The return value indicates whether the value fit and whether the
		/// write succeeded.
		/// </summary>
		/// <param name="value">2-bit binary value.</param>
		/// <param name="offset">The index offset to insert the value.</param>
		/// <param name="bitOffset">The bit offset to insert the value.</param>
		/// <returns>Indicates whether the value fit and whether the write succeeded.</returns>
		public bool Write2(int value, int offset, int bitOffset)
		{
			return Binary.ToBytes2(value, bitOffset, this.Data, this.Index + offset) != null;
		}

		/// <summary>
		/// Writes a 3-bit binary value to this buffer at a specified offset inside this buffer and
		/// a specified bit offset. The return value indicates whether the value fit and whether the
		/// write succeeded.
		/// </summary>
		/// <param name="value">3-bit binary value.</param>
		/// <param name="offset">The index offset to insert the value.</param>
		/// <param name="bitOffset">The bit offset to insert the value.</param>
		/// <returns>Indicates whether the value fit and whether the write succeeded.</returns>
		public bool Write3(int value, int offset, int bitOffset)
		{
			return Binary.ToBytes3(value, bitOffset, this.Data, this.Index + offset) != null;
		}

		/// <summary>
		/// Writes a 4-bit binary value to this buffer at a specified offset inside this buffer and
		/// a specified bit offset. The return value indicates whether the value fit and whether the
		/// write succeeded.
		/// </summary>
		/// <param name="value">4-bit binary value.</param>
		/// <param name="offset">The index offset to insert the value.</param>
		/// <param name="bitOffset">The bit offset to insert the value.</param>
		/// <returns>Indicates whether the value fit and whether the write succeeded.</returns>
		public bool Write4(int value, int offset, int bitOffset)
		{
			return Binary.ToBytes4(value, bitOffset, this.Data, this.Index + offset) != null;
		}

		/// <summary>
		/// Writes a 5-bit binary value to this buffer at a specified offset inside this buffer and
		/// a specified bit offset. The return value indicates whether the value fit and whether the
		/// write succeeded.
		/// </summary>
		/// <param name="value">5-bit binary value.</param>
		/// <param name="offset">The index offset to insert the value.</param>
		/// <param name="bitOffset">The bit offset to insert the value.</param>
		/// <returns>Indicates whether the value fit and whether the write succeeded.</returns>
		public bool Write5(int value, int offset, int bitOffset)
		{
			return Binary.ToBytes5(value, bitOffset, this.Data, this.Index + offset) != null;
		}

		/// <summary>
		/// Writes a 6-bit binary value to this buffer at a specified offset inside this buffer and
		/// a specified bit offset. The return value indicates whether the value fit and whether the
		/// write succeeded.
		/// </summary>
		/// <param name="value">6-bit binary value.</param>
		/// <param name="offset">The index offset to insert the value.</param>
		/// <param name="bitOffset">The bit offset to insert the value.</param>
		/// <returns>Indicates whether the value fit and whether the write succeeded.</returns>
		public bool Write6(int value, int offset, int bitOffset)
		{
			return Binary.ToBytes6(value, bitOffset, this.Data, this.Index + offset) != null;
		}

		/// <summary>
		/// Writes a 7-bit binary value to this buffer at a specified offset inside this buffer and
		/// a specified bit offset. The return value indicates whether the value fit and whether the
		/// write succeeded.
		/// </summary>
		/// <param name="value">7-bit binary value.</param>
		/// <param name="offset">The index offset to insert the value.</param>
		/// <param name="bitOffset">The bit offset to insert the value.</param>
		/// <returns>Indicates whether the value fit and whether the write succeeded.</returns>
		public bool Write7(int value, int offset, int bitOffset)
		{
			return Binary.ToBytes7(value, bitOffset, this.Data, this.Index + offset) != null;
		}

		/// <summary>
		/// Writes an unsigned/signed 8-bit integer (byte) to this buffer at specified offsets inside
		/// this buffer. The return value indicates whether the value fit and whether the write
		/// succeeded.
		/// </summary>
		/// <param name="value">An unsigned/signed 8-bit integer.</param>
		/// <param name="offset">The index offset to insert the value.</param>
		/// <returns>Indicates whether the value fit and whether the write succeeded.</returns>
		public bool Write8(int value, int offset)
		{
			// A single byte has no byte order, so LittleEndian is not used.
			return Binary.ToBytes8(value, this.Data, this.Index + offset) != null;
		}

		/// <summary>
		/// Writes an unsigned/signed 8-bit integer (byte) to this buffer at a specified offset
		/// inside this buffer. The return value indicates whether the value fit and whether the
		/// write succeeded. The output value of offsetPlus is the value of offset + 1.
		/// </summary>
		/// <param name="value">An unsigned/signed 8-bit integer.</param>
		/// <param name="offset">The index offset to insert the value.</param>
		/// <param name="offsetPlus">The value of offset + 1.</param>
		/// <returns>Indicates whether the value fit and whether the write succeeded.</returns>
		public bool Write8(int value, int offset, out int offsetPlus)
		{
			// offsetPlus is set before the write, so it holds offset + 1 whether or not the write
			// reports success.
			offsetPlus = offset + 1;
			return this.Write8(value, offset);
		}

		/// <summary>
		/// Writes an unsigned/signed 9-bit binary value to this buffer at a specified offset inside
		/// this buffer and a specified bit offset. The return value indicates whether the value fit
		/// and whether the write succeeded.
		/// </summary>
		/// <param name="value">An unsigned/signed 9-bit binary value.</param>
		/// <param name="offset">The index offset to insert the value.</param>
		/// <param name="bitOffset">The bit offset to insert the value.</param>
		/// <returns>Indicates whether the value fit and whether the write succeeded.</returns>
		public bool Write9(int value, int offset, int bitOffset)
		{
			// From 9 bits upward a field can span bytes, so LittleEndian is passed along.
			return Binary.ToBytes9(value, bitOffset, this.LittleEndian, this.Data, this.Index + offset) != null;
		}

		/// <summary>
		/// Writes an unsigned/signed 10-bit binary value to this buffer at a specified offset inside
		/// this buffer and a specified bit offset. The return value indicates whether the value fit
		/// and whether the write succeeded.
		/// </summary>
		/// <param name="value">An unsigned/signed 10-bit binary value.</param>
		/// <param name="offset">The index offset to insert the value.</param>
		/// <param name="bitOffset">The bit offset to insert the value.</param>
		/// <returns>Indicates whether the value fit and whether the write succeeded.</returns>
		public bool Write10(int value, int offset, int bitOffset)
		{
			return Binary.ToBytes10(value, bitOffset, this.LittleEndian, this.Data, this.Index + offset) != null;
		}

		/// <summary>
		/// Writes an unsigned/signed 11-bit binary value to this buffer at a specified offset inside
		/// this buffer and a specified bit offset. The return value indicates whether the value fit
		/// and whether the write succeeded.
		/// </summary>
		/// <param name="value">An unsigned/signed 11-bit binary value.</param>
		/// <param name="offset">The index offset to insert the value.</param>
		/// <param name="bitOffset">The bit offset to insert the value.</param>
		/// <returns>Indicates whether the value fit and whether the write succeeded.</returns>
		public bool Write11(int value, int offset, int bitOffset)
		{
			return Binary.ToBytes11(value, bitOffset, this.LittleEndian, this.Data, this.Index + offset) != null;
		}

		/// <summary>
		/// Writes an unsigned/signed 12-bit binary value to this buffer at a specified offset inside
		/// this buffer and a specified bit offset. The return value indicates whether the value fit
		/// and whether the write succeeded.
		/// </summary>
		/// <param name="value">An unsigned/signed 12-bit binary value.</param>
		/// <param name="offset">The index offset to insert the value.</param>
		/// <param name="bitOffset">The bit offset to insert the value.</param>
		/// <returns>Indicates whether the value fit and whether the write succeeded.</returns>
		public bool Write12(int value, int offset, int bitOffset)
		{
			return Binary.ToBytes12(value, bitOffset, this.LittleEndian, this.Data, this.Index + offset) != null;
		}

		/// <summary>
		/// Writes an unsigned/signed 13-bit binary value to this buffer at a specified offset inside
		/// this buffer and a specified bit offset. The return value indicates whether the value fit
		/// and whether the write succeeded.
		/// </summary>
		/// <param name="value">An unsigned/signed 13-bit binary value.</param>
		/// <param name="offset">The index offset to insert the value.</param>
		/// <param name="bitOffset">The bit offset to insert the value.</param>
		/// <returns>Indicates whether the value fit and whether the write succeeded.</returns>
		public bool Write13(int value, int offset, int bitOffset)
		{
			return Binary.ToBytes13(value, bitOffset, this.LittleEndian, this.Data, this.Index + offset) != null;
		}

		/// <summary>
		/// Writes an unsigned/signed 14-bit binary value to this buffer at a specified offset inside
		/// this buffer and a specified bit offset. The return value indicates whether the value fit
		/// and whether the write succeeded.
		/// </summary>
		/// <param name="value">An unsigned/signed 14-bit binary value.</param>
		/// <param name="offset">The index offset to insert the value.</param>
		/// <param name="bitOffset">The bit offset to insert the value.</param>
		/// <returns>Indicates whether the value fit and whether the write succeeded.</returns>
		public bool Write14(int value, int offset, int bitOffset)
		{
			return Binary.ToBytes14(value, bitOffset, this.LittleEndian, this.Data, this.Index + offset) != null;
		}

		/// <summary>
		/// Writes an unsigned/signed 15-bit binary value to this buffer at a specified offset inside
		/// this buffer and a specified bit offset. The return value indicates whether the value fit
		/// and whether the write succeeded.
		/// </summary>
		/// <param name="value">An unsigned/signed 15-bit binary value.</param>
		/// <param name="offset">The index offset to insert the value.</param>
		/// <param name="bitOffset">The bit offset to insert the value.</param>
		/// <returns>Indicates whether the value fit and whether the write succeeded.</returns>
		public bool Write15(int value, int offset, int bitOffset)
		{
			return Binary.ToBytes15(value, bitOffset, this.LittleEndian, this.Data, this.Index + offset) != null;
		}

		/// <summary>
		/// Writes an unsigned/signed 16-bit signed integer (short) to this buffer at a specified offset inside this buffer.
		/// The return value indicates whether the value fit and whether the write succeeded.
		/// </summary>
		/// <param name="value">An unsigned/signed 16-bit signed integer.</param>
		/// <param name="offset">The index offset to insert the value.</param>
		/// <returns>Indicates whether the value fit and whether the write succeeded.</returns>
		public bool Write16(int value, int offset)
		{
			return Binary.ToBytes16(value, this.LittleEndian, this.Data, this.Index + offset) != null;
		}

		/// <summary>
		/// Writes an unsigned/signed 16-bit binary value to this buffer at a specified offset inside
		/// this buffer. The return value indicates whether the value fit and whether the write
		/// succeeded. The output value of offsetPlus is the value of offset + 2.
		/// </summary>
		/// <param name="value">An unsigned/signed 16-bit binary value.</param>
		/// <param name="offset">The index offset to insert the value.</param>
		/// <param name="offsetPlus">The value of offset + 2.</param>
		/// <returns>Indicates whether the value fit and whether the write succeeded.</returns>
		public bool Write16(int value, int offset, out int offsetPlus)
		{
			// offsetPlus advances by the field width, 2 bytes, for chaining writes.
			offsetPlus = offset + 2;
			return this.Write16(value, offset);
		}

		/// <summary>
		/// Writes an unsigned/signed 17-bit binary value to this buffer at a specified offset inside
		/// this buffer and a specified bit offset. The return value indicates whether the value fit
		/// and whether the write succeeded.
		/// </summary>
		/// <param name="value">An unsigned/signed 17-bit binary value.</param>
		/// <param name="offset">The index offset to insert the value.</param>
		/// <param name="bitOffset">The bit offset to insert the value.</param>
		/// <returns>Indicates whether the value fit and whether the write succeeded.</returns>
		public bool Write17(int value, int offset, int bitOffset)
		{
			return Binary.ToBytes17(value, bitOffset, this.LittleEndian, this.Data, this.Index + offset) != null;
		}

		/// <summary>
		/// Writes an unsigned/signed 18-bit binary value to this buffer at a specified offset inside
		/// this buffer and a specified bit offset. The return value indicates whether the value fit
		/// and whether the write succeeded.
		/// </summary>
		/// <param name="value">An unsigned/signed 18-bit binary value.</param>
		/// <param name="offset">The index offset to insert the value.</param>
		/// <param name="bitOffset">The bit offset to insert the value.</param>
		/// <returns>Indicates whether the value fit and whether the write succeeded.</returns>
		public bool Write18(int value, int offset, int bitOffset)
		{
			return Binary.ToBytes18(value, bitOffset, this.LittleEndian, this.Data, this.Index + offset) != null;
		}

		/// <summary>
		/// Writes an unsigned/signed 19-bit binary value to this buffer at a specified offset inside
		/// this buffer and a specified bit offset. The return value indicates whether the value fit
		/// and whether the write succeeded.
		/// </summary>
		/// <param name="value">An unsigned/signed 19-bit binary value.</param>
		/// <param name="offset">The index offset to insert the value.</param>
		/// <param name="bitOffset">The bit offset to insert the value.</param>
		/// <returns>Indicates whether the value fit and whether the write succeeded.</returns>
		public bool Write19(int value, int offset, int bitOffset)
		{
			return Binary.ToBytes19(value, bitOffset, this.LittleEndian, this.Data, this.Index + offset) != null;
		}

		/// <summary>
		/// Writes an unsigned/signed 20-bit binary value to this buffer at a specified offset inside
		/// this buffer and a specified bit offset. The return value indicates whether the value fit
		/// and whether the write succeeded.
		/// </summary>
		/// <param name="value">An unsigned/signed 20-bit binary value.</param>
		/// <param name="offset">The index offset to insert the value.</param>
		/// <param name="bitOffset">The bit offset to insert the value.</param>
		/// <returns>Indicates whether the value fit and whether the write succeeded.</returns>
		public bool Write20(int value, int offset, int bitOffset)
		{
			return Binary.ToBytes20(value, bitOffset, this.LittleEndian, this.Data, this.Index + offset) != null;
		}

		/// <summary>
		/// Writes an unsigned/signed 21-bit binary value to this buffer at a specified offset inside
		/// this buffer and a specified bit offset. The return value indicates whether the value fit
		/// and whether the write succeeded.
		/// </summary>
		/// <param name="value">An unsigned/signed 21-bit binary value.</param>
		/// <param name="offset">The index offset to insert the value.</param>
		/// <param name="bitOffset">The bit offset to insert the value.</param>
		/// <returns>Indicates whether the value fit and whether the write succeeded.</returns>
		public bool Write21(int value, int offset, int bitOffset)
		{
			return Binary.ToBytes21(value, bitOffset, this.LittleEndian, this.Data, this.Index + offset) != null;
		}

		/// <summary>
		/// Writes an unsigned/signed 22-bit binary value to this buffer at a specified offset inside
		/// this buffer and a specified bit offset. The return value indicates whether the value fit
		/// and whether the write succeeded.
		/// </summary>
		/// <param name="value">An unsigned/signed 22-bit binary value.</param>
		/// <param name="offset">The index offset to insert the value.</param>
		/// <param name="bitOffset">The bit offset to insert the value.</param>
		/// <returns>Indicates whether the value fit and whether the write succeeded.</returns>
		public bool Write22(int value, int offset, int bitOffset)
		{
			return Binary.ToBytes22(value, bitOffset, this.LittleEndian, this.Data, this.Index + offset) != null;
		}

		/// <summary>
		/// Writes an unsigned/signed 23-bit binary value to this buffer at a specified offset inside
		/// this buffer and a specified bit offset. The return value indicates whether the value fit
		/// and whether the write succeeded.
		/// </summary>
		/// <param name="value">An unsigned/signed 23-bit binary value.</param>
		/// <param name="offset">The index offset to insert the value.</param>
		/// <param name="bitOffset">The bit offset to insert the value.</param>
		/// <returns>Indicates whether the value fit and whether the write succeeded.</returns>
		public bool Write23(int value, int offset, int bitOffset)
		{
			return Binary.ToBytes23(value, bitOffset, this.LittleEndian, this.Data, this.Index + offset) != null;
		}

		/// <summary>
		/// Writes an unsigned/signed 24-bit signed integer to this buffer at a specified offset inside this buffer.
		/// The return value indicates whether the value fit and whether the write succeeded.
		/// </summary>
		/// <param name="value">An unsigned/signed 24-bit signed integer.</param>
		/// <param name="offset">The index offset to insert the value.</param>
		/// <returns>Indicates whether the value fit and whether the write succeeded.</returns>
		public bool Write24(int value, int offset)
		{
			return Binary.ToBytes24(value, this.LittleEndian, this.Data, this.Index + offset) != null;
		}

		/// <summary>
		/// Writes an unsigned/signed 24-bit signed integer to this buffer at a specified offset
		/// inside this buffer. The output value of offsetPlus is the value of offset + 3.
		/// </summary>
		/// <param name="value">An unsigned/signed 24-bit signed integer.</param>
		/// <param name="offset">The index offset to insert the value.</param>
		/// <param name="offsetPlus">The value of offset + 3.</param>
		/// <returns>Indicates whether the value fit and whether the write succeeded.</returns>
		public bool Write24(int value, int offset, out int offsetPlus)
		{
			offsetPlus = offset + 3;
			return this.Write24(value, offset);
		}

		/// <summary>
		/// Writes an unsigned 32-bit integer (long) to this buffer at a specified offset inside
		/// this buffer. The return value indicates whether the value fit and whether the write
		/// succeeded.
		/// </summary>
		/// <param name="value">An unsigned 32-bit integer.</param>
		/// <param name="offset">The index offset to insert the value.</param>
		/// <returns>Indicates whether the value fit and whether the write succeeded.</returns>
		public bool Write32(long value, int offset)
		{
			// The value is a long so an unsigned 32-bit value fits.
			return Binary.ToBytes32(value, this.LittleEndian, this.Data, this.Index + offset) != null;
		}

		/// <summary>
		/// Writes an unsigned 32-bit integer (long) to this buffer at a specified offset inside
		/// this buffer. The return value indicates whether the value fit and whether the write
		/// succeeded. The output value of offsetPlus is the value of offset + 4.
		/// </summary>
		/// <param name="value">An unsigned 32-bit integer.</param>
		/// <param name="offset">The index offset to insert the value.</param>
		/// <param name="offsetPlus">The value of offset + 4.</param>
		/// <returns>Indicates whether the value fit and whether the write succeeded.</returns>
		public bool Write32(long value, int offset, out int offsetPlus)
		{
			offsetPlus = offset + 4;
			return this.Write32(value, offset);
		}

		/// <summary>
		/// Writes an unsigned/signed 40-bit binary value to this buffer at a specified offset inside
		/// this buffer. The return value indicates whether the value fit and whether the write
		/// succeeded.
		/// </summary>
		/// <param name="value">An unsigned/signed 40-bit binary value.</param>
		/// <param name="offset">The index offset to insert the value.</param>
		/// <returns>Indicates whether the value fit and whether the write succeeded.</returns>
		public bool Write40(long value, int offset)
		{
			return Binary.ToBytes40(value, this.LittleEndian, this.Data, this.Index + offset) != null;
		}

		/// <summary>
		/// Writes an unsigned/signed 40-bit binary value to this buffer at a specified offset inside
		/// this buffer. The return value indicates whether the value fit and whether the write
		/// succeeded. The output value of offsetPlus is the value of offset + 5.
		/// </summary>
		/// <param name="value">An unsigned/signed 40-bit binary value.</param>
		/// <param name="offset">The index offset to insert the value.</param>
		/// <param name="offsetPlus">The value of offset + 5.</param>
		/// <returns>Indicates whether the value fit and whether the write succeeded.</returns>
		public bool Write40(long value, int offset, out int offsetPlus)
		{
			offsetPlus = offset + 5;
			return this.Write40(value, offset);
		}

		/// <summary>
		/// Writes an unsigned/signed 48-bit binary value to this buffer at a specified offset inside
		/// this buffer. The return value indicates whether the value fit and whether the write
		/// succeeded.
		/// </summary>
		/// <param name="value">An unsigned/signed 48-bit binary value.</param>
		/// <param name="offset">The index offset to insert the value.</param>
		/// <returns>Indicates whether the value fit and whether the write succeeded.</returns>
		public bool Write48(long value, int offset)
		{
			return Binary.ToBytes48(value, this.LittleEndian, this.Data, this.Index + offset) != null;
		}

		/// <summary>
		/// Writes an unsigned/signed 48-bit binary value to this buffer at a specified offset inside
		/// this buffer. The return value indicates whether the value fit and whether the write
		/// succeeded. The output value of offsetPlus is the value of offset + 6.
		/// </summary>
		/// <param name="value">An unsigned/signed 48-bit binary value.</param>
		/// <param name="offset">The index offset to insert the value.</param>
		/// <param name="offsetPlus">The value of offset + 6.</param>
		/// <returns>Indicates whether the value fit and whether the write succeeded.</returns>
		public bool Write48(long value, int offset, out int offsetPlus)
		{
			offsetPlus = offset + 6;
			return this.Write48(value, offset);
		}

		/// <summary>
		/// Writes an unsigned/signed 56-bit binary value to this buffer at a specified offset inside
		/// this buffer. The return value indicates whether the value fit and whether the write
		/// succeeded.
		/// </summary>
		/// <param name="value">An unsigned/signed 56-bit binary value.</param>
		/// <param name="offset">The index offset to insert the value.</param>
		/// <returns>Indicates whether the value fit and whether the write succeeded.</returns>
		public bool Write56(long value, int offset)
		{
			return Binary.ToBytes56(value, this.LittleEndian, this.Data, this.Index + offset) != null;
		}

		/// <summary>
		/// Writes an unsigned/signed 56-bit binary value to this buffer at a specified offset inside
		/// this buffer. The return value indicates whether the value fit and whether the write
		/// succeeded. The output value of offsetPlus is the value of offset + 7.
		/// </summary>
		/// <param name="value">An unsigned/signed 56-bit binary value.</param>
		/// <param name="offset">The index offset to insert the value.</param>
		/// <param name="offsetPlus">The value of offset + 7.</param>
		/// <returns>Indicates whether the value fit and whether the write succeeded.</returns>
		public bool Write56(long value, int offset, out int offsetPlus)
		{
			offsetPlus = offset + 7;
			return this.Write56(value, offset);
		}

		/// <summary>
		/// Writes an unsigned/signed 64-bit binary value to this buffer at a specified offset inside
		/// this buffer. The return value indicates whether the value fit and whether the write
		/// succeeded.
		/// </summary>
		/// <param name="value">An unsigned/signed 64-bit binary value.</param>
		/// <param name="offset">The index offset to insert the value.</param>
		/// <returns>Indicates whether the value fit and whether the write succeeded.</returns>
		public bool Write64(long value, int offset)
		{
			return Binary.ToBytes64(value, this.LittleEndian, this.Data, this.Index + offset) != null;
		}

		/// <summary>
		/// Writes an unsigned/signed 64-bit binary value to this buffer at a specified offset inside
		/// this buffer. The return value indicates whether the value fit and whether the write
		/// succeeded. The output value of offsetPlus is the value of offset + 8.
		/// </summary>
		/// <param name="value">An unsigned/signed 64-bit binary value.</param>
		/// <param name="offset">The index offset to insert the value.</param>
		/// <param name="offsetPlus">The value of offset + 8.</param>
		/// <returns>Indicates whether the value fit and whether the write succeeded.</returns>
		public bool Write64(long value, int offset, out int offsetPlus)
		{
			offsetPlus = offset + 8;
			return this.Write64(value, offset);
		}

		/// <summary>
		/// Reads a single byte and extracts a 1-bit binary value from it.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="bitOffset">The bit offset to get the value from.</param>
		public bool Read1(int offset, int bitOffset)
		{
			return Binary.FromBytes1(this.Data, this.Index + offset, bitOffset);
		}

		/// <summary>
		/// Reads a single byte and extracts an unsigned 2-bit binary value from it.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="bitOffset">The bit offset to get the value from.</param>
		public int Read2(int offset, int bitOffset)
		{
			return Binary.FromBytes2(this.Data, this.Index + offset, bitOffset);
		}

		/// <summary>
		/// Reads a single byte and extracts a signed 2-bit binary value from it.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="bitOffset">The bit offset to get the value from.</param>
		public int Read2Signed(int offset, int bitOffset)
		{
			int result = this.Read2(offset, bitOffset);
			// Two's complement for 2 bits. Values above 1 are negative, so 3 becomes 3 - 4 = -1.
			if (result > 1)
			{
				result -= 4;
			}
			return result;
		}

		/// <summary>
		/// Reads a single byte and extracts an unsigned 3-bit binary value from it.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="bitOffset">The bit offset to get the value from.</param>
		public int Read3(int offset, int bitOffset)
		{
			return Binary.FromBytes3(this.Data, this.Index + offset, bitOffset);
		}

		/// <summary>
		/// Reads a single byte and extracts a signed 3-bit binary value from it.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="bitOffset">The bit offset to get the value from.</param>
		public int Read3Signed(int offset, int bitOffset)
		{
			int result = this.Read3(offset, bitOffset);
			// Two's complement for 3 bits. For example, 5 becomes 5 - 8 = -3.
			if (result > 3)
			{
				result -= 8;
			}
			return result;
		}

		/// <summary>
		/// Reads a single byte and extracts an unsigned 4-bit binary value from it.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="bitOffset">The bit offset to get the value from.</param>
		public int Read4(int offset, int bitOffset)
		{
			return Binary.FromBytes4(this.Data, this.Index + offset, bitOffset);
		}

		/// <summary>
		/// Reads a single byte and extracts a signed 4-bit binary value from it.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="bitOffset">The bit offset to get the value from.</param>
		public int Read4Signed(int offset, int bitOffset)
		{
			int result = this.Read4(offset, bitOffset);
			// Two's complement for 4 bits. For example, 15 becomes 15 - 16 = -1.
			if (result > 7)
			{
				result -= 16;
			}
			return result;
		}

		/// <summary>
		/// Reads a single byte and extracts an unsigned 5-bit binary value from it.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="bitOffset">The bit offset to get the value from.</param>
		public int Read5(int offset, int bitOffset)
		{
			return Binary.FromBytes5(this.Data, this.Index + offset, bitOffset);
		}

		/// <summary>
		/// Reads a single byte and extracts a signed 5-bit binary value from it.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="bitOffset">The bit offset to get the value from.</param>
		public int Read5Signed(int offset, int bitOffset)
		{
			int result = this.Read5(offset, bitOffset);
			// Two's complement for 5 bits. For example, 16 becomes 16 - 32 = -16.
			if (result > 15)
			{
				result -= 32;
			}
			return result;
		}

		/// <summary>
		/// Reads a single byte and extracts an unsigned 6-bit binary value from it.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="bitOffset">The bit offset to get the value from.</param>
		public int Read6(int offset, int bitOffset)
		{
			return Binary.FromBytes6(this.Data, this.Index + offset, bitOffset);
		}

		/// <summary>
		/// Reads a single byte and extracts a signed 6-bit binary value from it.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="bitOffset">The bit offset to get the value from.</param>
		public int Read6Signed(int offset, int bitOffset)
		{
			int result = this.Read6(offset, bitOffset);
			// Two's complement for 6 bits. For example, 40 becomes 40 - 64 = -24.
			if (result > 31)
			{
				result -= 64;
			}
			return result;
		}

		/// <summary>
		/// Reads a single byte and extracts an unsigned 7-bit binary value from it.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="bitOffset">The bit offset to get the value from.</param>
		public int Read7(int offset, int bitOffset)
		{
			return Binary.FromBytes7(this.Data, this.Index + offset, bitOffset);
		}

		/// <summary>
		/// Reads a single byte and extracts a signed 7-bit binary value from it.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="bitOffset">The bit offset to get the value from.</param>
		public int Read7Signed(int offset, int bitOffset)
		{
			int result = this.Read7(offset, bitOffset);
			// Two's complement for 7 bits. For example, 100 becomes 100 - 128 = -28.
			if (result > 63)
			{
				result -= 128;
			}
			return result;
		}

		/// <summary>
		/// Reads a single byte as an unsigned 8-bit integer.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		public int Read8(int offset)
		{
			return Binary.FromBytes8(this.Data, this.Index + offset);
		}

		/// <summary>
		/// Reads a single byte as a signed 8-bit integer.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		public int Read8Signed(int offset)
		{
			int result = this.Read8(offset);
			// A value above 127 is shifted by 256. For example, 200 becomes 200 - 256 = -56.
			if (result > sbyte.MaxValue)
			{
				result -= byte.MaxValue + 1;
			}
			return result;
		}

		/// <summary>
		/// Reads a single byte as an unsigned 8-bit integer.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="offsetPlus">The index offset to start reading from next.</param>
		public int Read8(int offset, out int offsetPlus)
		{
			// offsetPlus is the position just after this field, so sequential reads can be
			// chained.
			offsetPlus = offset + 1;
			return this.Read8(offset);
		}

		/// <summary>
		/// Reads a single byte as a signed 8-bit integer.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="offsetPlus">The index offset to start reading from next.</param>
		public int Read8Signed(int offset, out int offsetPlus)
		{
			offsetPlus = offset + 1;
			return this.Read8Signed(offset);
		}


		/// <summary>
		/// Reads two bytes and extracts an unsigned 9-bit binary value from it.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="bitOffset">The bit offset to get the value from.</param>
		public int Read9(int offset, int bitOffset)
		{
			return Binary.FromBytes9(this.Data, this.Index + offset, bitOffset);
		}

		/// <summary>
		/// Reads two bytes and extracts a signed 9-bit binary value from it.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="bitOffset">The bit offset to get the value from.</param>
		public int Read9Signed(int offset, int bitOffset)
		{
			int result = this.Read9(offset, bitOffset);
			// Two's complement for 9 bits. For example, 511 becomes 511 - 512 = -1.
			if (result > 255)
			{
				result -= 512;
			}
			return result;
		}

		/// <summary>
		/// Reads two bytes and extracts an unsigned 10-bit binary value from it.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="bitOffset">The bit offset to get the value from.</param>
		public int Read10(int offset, int bitOffset)
		{
			return Binary.FromBytes10(this.Data, this.Index + offset, bitOffset);
		}

		/// <summary>
		/// Reads two bytes and extracts a signed 10-bit binary value from it.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="bitOffset">The bit offset to get the value from.</param>
		public int Read10Signed(int offset, int bitOffset)
		{
			int result = this.Read10(offset, bitOffset);
			// Two's complement for 10 bits. For example, 600 becomes 600 - 1024 = -424.
			if (result > 511)
			{
				result -= 1024;
			}
			return result;
		}

		/// <summary>
		/// Reads two bytes and extracts an unsigned 11-bit binary value from it.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="bitOffset">The bit offset to get the value from.</param>
		public int Read11(int offset, int bitOffset)
		{
			return Binary.FromBytes11(this.Data, this.Index + offset, bitOffset);
		}

		/// <summary>
		/// Reads two bytes and extracts a signed 11-bit binary value from it.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="bitOffset">The bit offset to get the value from.</param>
		public int Read11Signed(int offset, int bitOffset)
		{
			int result = this.Read11(offset, bitOffset);
			// Two's complement for 11 bits. For example, 2047 becomes 2047 - 2048 = -1.
			if (result > 1023)
			{
				result -= 2048;
			}
			return result;
		}

		/// <summary>
		/// Reads two bytes and extracts an unsigned 12-bit binary value from it.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="bitOffset">The bit offset to get the value from.</param>
		public int Read12(int offset, int bitOffset)
		{
			return Binary.FromBytes12(this.Data, this.Index + offset, bitOffset);
		}

		/// <summary>
		/// Reads two bytes and extracts a signed 12-bit binary value from it.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="bitOffset">The bit offset to get the value from.</param>
		public int Read12Signed(int offset, int bitOffset)
		{
			int result = this.Read12(offset, bitOffset);
			// Two's complement for 12 bits. For example, 2048 becomes 2048 - 4096 = -2048.
			if (result > 2047)
			{
				result -= 4096;
			}
			return result;
		}

		/// <summary>
		/// Reads two bytes and extracts an unsigned 13-bit binary value from it.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="bitOffset">The bit offset to get the value from.</param>
		public int Read13(int offset, int bitOffset)
		{
			return Binary.FromBytes13(this.Data, this.Index + offset, bitOffset);
		}

		/// <summary>
		/// Reads two bytes and extracts a signed 13-bit binary value from it.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="bitOffset">The bit offset to get the value from.</param>
		public int Read13Signed(int offset, int bitOffset)
		{
			int result = this.Read13(offset, bitOffset);
			// Two's complement for 13 bits. For example, 8191 becomes 8191 - 8192 = -1.
			if (result > 4095)
			{
				result -= 8192;
			}
			return result;
		}

		/// <summary>
		/// Reads two bytes and extracts an unsigned 14-bit binary value from it.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="bitOffset">The bit offset to get the value from.</param>
		public int Read14(int offset, int bitOffset)
		{
			return Binary.FromBytes14(this.Data, this.Index + offset, bitOffset);
		}

		/// <summary>
		/// Reads two bytes and extracts a signed 14-bit binary value from it.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="bitOffset">The bit offset to get the value from.</param>
		public int Read14Signed(int offset, int bitOffset)
		{
			int result = this.Read14(offset, bitOffset);
			// Two's complement for 14 bits. For example, 10000 becomes 10000 - 16384 = -6384.
			if (result > 8191)
			{
				result -= 16384;
			}
			return result;
		}

		/// <summary>
		/// Reads two bytes and extracts an unsigned 15-bit binary value from it.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="bitOffset">The bit offset to get the value from.</param>
		public int Read15(int offset, int bitOffset)
		{
			return Binary.FromBytes15(this.Data, this.Index + offset, bitOffset);
		}

		/// <summary>
		/// Reads two bytes and extracts a signed 15-bit binary value from it.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="bitOffset">The bit offset to get the value from.</param>
		public int Read15Signed(int offset, int bitOffset)
		{
			int result = this.Read15(offset, bitOffset);
			// Two's complement for 15 bits. For example, 32767 becomes 32767 - 32768 = -1.
			if (result > 16383)
			{
				result -= 32768;
			}
			return result;
		}



		/// <summary>
		/// Reads two bytes as an unsigned 16-bit integer.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		public int Read16(int offset)
		{
			return Binary.FromBytes16(this.Data, this.Index + offset, this.LittleEndian);
		}

		/// <summary>
		/// Reads two bytes as a signed 16-bit integer.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		public int Read16Signed(int offset)
		{
			int result = this.Read16(offset);
			// Two's complement for 16 bits. For example, 65535 becomes 65535 - 65536 = -1.
			if (result > 32767)
			{
				result -= 65536;
			}
			return result;
		}

		/// <summary>
		/// Reads two bytes as an unsigned 16-bit integer.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="offsetPlus">The index offset to start reading from next.</param>
		public int Read16(int offset, out int offsetPlus)
		{
			offsetPlus = offset + 2;
			return this.Read16(offset);
		}

		/// <summary>
		/// Reads two bytes as a signed 16-bit integer.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="offsetPlus">The index offset to start reading from next.</param>
		public int Read16Signed(int offset, out int offsetPlus)
		{
			offsetPlus = offset + 2;
			return this.Read16Signed(offset);
		}



		/// <summary>
		/// Reads three bytes and extracts an unsigned 17-bit binary value from it.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="bitOffset">The bit offset to get the value from.</param>
		public int Read17(int offset, int bitOffset)
		{
			return Binary.FromBytes17(this.Data, this.Index + offset, bitOffset);
		}

		/// <summary>
		/// Reads three bytes and extracts a signed 17-bit binary value from it.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="bitOffset">The bit offset to get the value from.</param>
		public int Read17Signed(int offset, int bitOffset)
		{
			int result = this.Read17(offset, bitOffset);
			// Two's complement for 17 bits. For example, 131071 becomes 131071 - 131072 = -1.
			if (result > 65535)
			{
				result -= 131072;
			}
			return result;
		}

		/// <summary>
		/// Reads three bytes and extracts an unsigned 18-bit binary value from it.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="bitOffset">The bit offset to get the value from.</param>
		public int Read18(int offset, int bitOffset)
		{
			return Binary.FromBytes18(this.Data, this.Index + offset, bitOffset);
		}

		/// <summary>
		/// Reads three bytes and extracts a signed 18-bit binary value from it.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="bitOffset">The bit offset to get the value from.</param>
		public int Read18Signed(int offset, int bitOffset)
		{
			int result = this.Read18(offset, bitOffset);
			// Two's complement for 18 bits. For example, 131072 becomes 131072 - 262144 = -131072.
			if (result > 131071)
			{
				result -= 262144;
			}
			return result;
		}

		/// <summary>
		/// Reads three bytes and extracts an unsigned 19-bit binary value from it.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="bitOffset">The bit offset to get the value from.</param>
		public int Read19(int offset, int bitOffset)
		{
			return Binary.FromBytes19(this.Data, this.Index + offset, bitOffset);
		}

		/// <summary>
		/// Reads three bytes and extracts a signed 19-bit binary value from it.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="bitOffset">The bit offset to get the value from.</param>
		public int Read19Signed(int offset, int bitOffset)
		{
			int result = this.Read19(offset, bitOffset);
			// Two's complement for 19 bits. For example, 524287 becomes 524287 - 524288 = -1.
			if (result > 262143)
			{
				result -= 524288;
			}
			return result;
		}

		/// <summary>
		/// Reads three bytes and extracts an unsigned 20-bit binary value from it.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="bitOffset">The bit offset to get the value from.</param>
		public int Read20(int offset, int bitOffset)
		{
			return Binary.FromBytes20(this.Data, this.Index + offset, bitOffset);
		}

		/// <summary>
		/// Reads three bytes and extracts a signed 20-bit binary value from it.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="bitOffset">The bit offset to get the value from.</param>
		public int Read20Signed(int offset, int bitOffset)
		{
			int result = this.Read20(offset, bitOffset);
			// Two's complement for 20 bits. For example, 1048575 becomes 1048575 - 1048576 = -1.
			if (result > 524287)
			{
				result -= 1048576;
			}
			return result;
		}

		/// <summary>
		/// Reads three bytes and extracts an unsigned 21-bit binary value from it.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="bitOffset">The bit offset to get the value from.</param>
		public int Read21(int offset, int bitOffset)
		{
			return Binary.FromBytes21(this.Data, this.Index + offset, bitOffset);
		}

		/// <summary>
		/// Reads three bytes and extracts a signed 21-bit binary value from it.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="bitOffset">The bit offset to get the value from.</param>
		public int Read21Signed(int offset, int bitOffset)
		{
			int result = this.Read21(offset, bitOffset);
			// Two's complement for 21 bits. For example, 2097151 becomes 2097151 - 2097152 = -1.
			if (result > 1048575)
			{
				result -= 2097152;
			}
			return result;
		}

		/// <summary>
		/// Reads three bytes and extracts an unsigned 22-bit binary value from it.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="bitOffset">The bit offset to get the value from.</param>
		public int Read22(int offset, int bitOffset)
		{
			return Binary.FromBytes22(this.Data, this.Index + offset, bitOffset);
		}

		/// <summary>
		/// Reads three bytes and extracts a signed 22-bit binary value from it.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="bitOffset">The bit offset to get the value from.</param>
		public int Read22Signed(int offset, int bitOffset)
		{
			int result = this.Read22(offset, bitOffset);
			// Two's complement for 22 bits. For example, 4194303 becomes 4194303 - 4194304 = -1.
			if (result > 2097151)
			{
				result -= 4194304;
			}
			return result;
		}

		/// <summary>
		/// Reads three bytes and extracts an unsigned 23-bit binary value from it.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="bitOffset">The bit offset to get the value from.</param>
		public int Read23(int offset, int bitOffset)
		{
			return Binary.FromBytes23(this.Data, this.Index + offset, bitOffset);
		}

		/// <summary>
		/// Reads three bytes and extracts a signed 23-bit binary value from it.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="bitOffset">The bit offset to get the value from.</param>
		public int Read23Signed(int offset, int bitOffset)
		{
			int result = this.Read23(offset, bitOffset);
			// Two's complement for 23 bits. For example, 8388607 becomes 8388607 - 8388608 = -1.
			if (result > 4194303)
			{
				result -= 8388608;
			}
			return result;
		}

		/// <summary>
		/// Reads three bytes as an unsigned 24-bit integer.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		public int Read24(int offset)
		{
			return Binary.FromBytes24(this.Data, this.Index + offset, this.LittleEndian);
		}

		/// <summary>
		/// Reads three bytes as a signed 24-bit integer.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		public int Read24Signed(int offset)
		{
			int result = this.Read24(offset);
			// Two's complement for 24 bits. For example, 16777215 becomes 16777215 - 16777216 =
			// -1.
			if (result > 8388607)
			{
				result -= 16777216;
			}
			return result;
		}

		/// <summary>
		/// Reads three bytes as an unsigned 24-bit integer.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="offsetPlus">The index offset to start reading from next.</param>
		public int Read24(int offset, out int offsetPlus)
		{
			offsetPlus = offset + 3;
			return this.Read24(offset);
		}

		/// <summary>
		/// Reads three bytes as a signed 24-bit integer.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="offsetPlus">The index offset to start reading from next.</param>
		public int Read24Signed(int offset, out int offsetPlus)
		{
			offsetPlus = offset + 3;
			return this.Read24Signed(offset);
		}

		/// <summary>
		/// Reads four bytes as an unsigned 32-bit integer.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		public long Read32(int offset)
		{
			return Binary.FromBytes32(this.Data, this.Index + offset, this.LittleEndian);
		}

		/// <summary>
		/// Reads four bytes as a signed 32-bit integer.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		public long Read32Signed(int offset)
		{
			long result = this.Read32(offset);
			// The unsigned read comes back as a long, so values above int.MaxValue are shifted
			// down. For example, 4294967295 becomes -1.
			if (result > 2147483647)
			{
				result -= 4294967296;
			}
			return result;
		}

		/// <summary>
		/// Reads four bytes as an unsigned 32-bit integer.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="offsetPlus">The index offset to start reading from next.</param>
		public long Read32(int offset, out int offsetPlus)
		{
			offsetPlus = offset + 4;
			return this.Read32(offset);
		}

		/// <summary>
		/// Reads four bytes as a signed 32-bit integer.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="offsetPlus">The index offset to start reading from next.</param>
		public long Read32Signed(int offset, out int offsetPlus)
		{
			offsetPlus = offset + 4;
			return this.Read32Signed(offset);
		}

		/// <summary>
		/// Reads five bytes and extracts an unsigned 40-bit binary value from it.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		public long Read40(int offset)
		{
			return Binary.FromBytes40(this.Data, this.Index + offset, this.LittleEndian);
		}

		/// <summary>
		/// Reads five bytes and extracts a signed 40-bit binary value from it.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		public long Read40Signed(int offset)
		{
			long result = this.Read40(offset);
			// Two's complement for 40 bits. All ones, 1099511627775, becomes -1.
			if (result > 549755813887)
			{
				result -= 1099511627776;
			}
			return result;
		}

		/// <summary>
		/// Reads five bytes and extracts an unsigned 40-bit binary value from it.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="offsetPlus">The index offset to start reading from next.</param>
		public long Read40(int offset, out int offsetPlus)
		{
			offsetPlus = offset + 5;
			return this.Read40(offset);
		}

		/// <summary>
		/// Reads five bytes and extracts a signed 40-bit binary value from it.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="offsetPlus">The index offset to start reading from next.</param>
		public long Read40Signed(int offset, out int offsetPlus)
		{
			offsetPlus = offset + 5;
			return this.Read40Signed(offset);
		}

		/// <summary>
		/// Reads six bytes and extracts an unsigned 48-bit binary value from it.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		public long Read48(int offset)
		{
			return Binary.FromBytes48(this.Data, this.Index + offset, this.LittleEndian);
		}

		/// <summary>
		/// Reads six bytes and extracts a signed 48-bit binary value from it.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		public long Read48Signed(int offset)
		{
			long result = this.Read48(offset);
			// Two's complement for 48 bits. All ones, 281474976710655, becomes -1.
			if (result > 140737488355327)
			{
				result -= 281474976710656;
			}
			return result;
		}

		/// <summary>
		/// Reads six bytes and extracts an unsigned 48-bit binary value from it.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="offsetPlus">The index offset to start reading from next.</param>
		public long Read48(int offset, out int offsetPlus)
		{
			offsetPlus = offset + 6;
			return this.Read48(offset);
		}

		/// <summary>
		/// Reads six bytes and extracts a signed 48-bit binary value from it.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="offsetPlus">The index offset to start reading from next.</param>
		public long Read48Signed(int offset, out int offsetPlus)
		{
			offsetPlus = offset + 6;
			return this.Read48Signed(offset);
		}

		/// <summary>
		/// Reads seven bytes and extracts an unsigned 56-bit binary value from it.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		public long Read56(int offset)
		{
			return Binary.FromBytes56(this.Data, this.Index + offset, this.LittleEndian);
		}

		/// <summary>
		/// Reads seven bytes and extracts a signed 56-bit binary value from it.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		public long Read56Signed(int offset)
		{
			long result = this.Read56(offset);
			// Two's complement for 56 bits. All ones, 72057594037927935, becomes -1.
			if (result > 36028797018963967)
			{
				result -= 72057594037927936;
			}
			return result;
		}

		/// <summary>
		/// Reads seven bytes and extracts an unsigned 56-bit binary value from it.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="offsetPlus">The index offset to start reading from next.</param>
		public long Read56(int offset, out int offsetPlus)
		{
			offsetPlus = offset + 7;
			return this.Read56(offset);
		}

		/// <summary>
		/// Reads seven bytes and extracts a signed 56-bit binary value from it.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="offsetPlus">The index offset to start reading from next.</param>
		public long Read56Signed(int offset, out int offsetPlus)
		{
			offsetPlus = offset + 7;
			return this.Read56Signed(offset);
		}

		/// <summary>
		/// Reads eight bytes and extracts an unsigned 64-bit binary value from it.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		public long Read64(int offset)
		{
			return Binary.FromBytes64(this.Data, this.Index + offset, this.LittleEndian);
		}

		/// <summary>
		/// Reads eight bytes and extracts a signed 64-bit binary value from it.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		public long Read64Signed(int offset)
		{
			// No adjustment is made. The long from Read64 is returned as is, since a long is
			// already 64 bits wide.
			return this.Read64(offset);
		}

		/// <summary>
		/// Reads eight bytes and extracts an unsigned 64-bit binary value from it.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="offsetPlus">The index offset to start reading from next.</param>
		public long Read64(int offset, out int offsetPlus)
		{
			offsetPlus = offset + 8;
			return this.Read64(offset);
		}

		/// <summary>
		/// Reads eight bytes and extracts a signed 64-bit binary value from it.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="offsetPlus">The index offset to start reading from next.</param>
		public long Read64Signed(int offset, out int offsetPlus)
		{
			offsetPlus = offset + 8;
			return this.Read64Signed(offset);
		}

		/// <summary>
		/// Reads UTF-8 text from this buffer.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		public string ReadUtf8String(int offset)
		{
			// Decodes from offset to the end of the window, so any trailing bytes are included in
			// the text.
			return System.Text.Encoding.UTF8.GetString(this.Data, this.Index + offset, this.Length - offset);
		}

		/// <summary>
		/// Reads UTF-8 text from this buffer.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="length">The number of bytes to read from the underlying data.</param>
		public string ReadUtf8String(int offset, int length)
		{
			// The length is in bytes, not characters. A multi-byte UTF-8 sequence cut at the end
			// is decoded by the encoder's own replacement rules.
			return System.Text.Encoding.UTF8.GetString(this.Data, this.Index + offset, length);
		}

		// ****************************
		// ***** CONVENIENCE READS *****
		// ****************************

		/// <summary>
		/// Attempts to read a single byte and extract a 1-bit binary value from it. If the buffer
		/// length is not large enough, an error will be thrown.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="bitOffset">The bit offset to get the value from.</param>
		public bool TryRead1(int offset, int bitOffset, out bool value)
		{
			// Index is added here, so the offset is relative to the window like every other read.
			return Binary.TryFromBytes1(this.Data, this.Index + offset, bitOffset, out value);
		}

		/// <summary>
		/// Attempts to read a single byte and extract an unsigned 2-bit binary value from it. If
		/// the buffer length is not large enough, an error will be thrown.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="bitOffset">The bit offset to get the value from.</param>
		public bool TryRead2(int offset, int bitOffset, out int value)
		{
			return Binary.TryFromBytes2(this.Data, this.Index + offset, bitOffset, out value);
		}

		/// <summary>
		/// Attempts to read a single byte and extract an unsigned 3-bit binary value from it. If
		/// the buffer length is not large enough, an error will be thrown.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="bitOffset">The bit offset to get the value from.</param>
		public bool TryRead3(int offset, int bitOffset, out int value)
		{
			return Binary.TryFromBytes3(this.Data, this.Index + offset, bitOffset, out value);
		}

		/// <summary>
		/// Attempts to read a single byte and extract an unsigned 4-bit binary value from it. If
		/// the buffer length is not large enough, an error will be thrown.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="bitOffset">The bit offset to get the value from.</param>
		public bool TryRead4(int offset, int bitOffset, out int value)
		{
			return Binary.TryFromBytes4(this.Data, this.Index + offset, bitOffset, out value);
		}

		/// <summary>
		/// Attempts to read a single byte and extract an unsigned 5-bit binary value from it. If
		/// the buffer length is not large enough, an error will be thrown.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="bitOffset">The bit offset to get the value from.</param>
		public bool TryRead5(int offset, int bitOffset, out int value)
		{
			return Binary.TryFromBytes5(this.Data, this.Index + offset, bitOffset, out value);
		}

		/// <summary>
		/// Attempts to read a single byte and extract an unsigned 6-bit binary value from it. If
		/// the buffer length is not large enough, an error will be thrown.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="bitOffset">The bit offset to get the value from.</param>
		public bool TryRead6(int offset, int bitOffset, out int value)
		{
			return Binary.TryFromBytes6(this.Data, this.Index + offset, bitOffset, out value);
		}

		/// <summary>
		/// Attempts to read a single byte and extract an unsigned 7-bit binary value from it. If
		/// the buffer length is not large enough, an error will be thrown.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="bitOffset">The bit offset to get the value from.</param>
		public bool TryRead7(int offset, int bitOffset, out int value)
		{
			return Binary.TryFromBytes7(this.Data, this.Index + offset, bitOffset, out value);
		}

		/// <summary>
		/// Attempts to read a single byte into an unsigned 8-bit integer. If the buffer length is
		/// not large enough, an error will be thrown.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		public bool TryRead8(int offset, out int value)
		{
			return Binary.TryFromBytes8(this.Data, this.Index + offset, out value);
		}

		/// <summary>
		/// Attempts to read two bytes and extract an unsigned 9-bit binary value from them.
		/// If the buffer length is not large enough, an error will be thrown.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="bitOffset">The bit offset to get the value from.</param>
		public bool TryRead9(int offset, int bitOffset, out int value)
		{
			return Binary.TryFromBytes9(this.Data, this.Index + offset, bitOffset, out value);
		}

		/// <summary>
		/// Attempts to read two bytes and extract an unsigned 10-bit binary value from them.
		/// If the buffer length is not large enough, an error will be thrown.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="bitOffset">The bit offset to get the value from.</param>
		public bool TryRead10(int offset, int bitOffset, out int value)
		{
			return Binary.TryFromBytes10(this.Data, this.Index + offset, bitOffset, out value);
		}

		/// <summary>
		/// Attempts to read two bytes and extract an unsigned 11-bit binary value from them.
		/// If the buffer length is not large enough, an error will be thrown.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="bitOffset">The bit offset to get the value from.</param>
		public bool TryRead11(int offset, int bitOffset, out int value)
		{
			return Binary.TryFromBytes11(this.Data, this.Index + offset, bitOffset, out value);
		}

		/// <summary>
		/// Attempts to read two bytes and extract an unsigned 12-bit binary value from them.
		/// If the buffer length is not large enough, an error will be thrown.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="bitOffset">The bit offset to get the value from.</param>
		public bool TryRead12(int offset, int bitOffset, out int value)
		{
			return Binary.TryFromBytes12(this.Data, this.Index + offset, bitOffset, out value);
		}

		/// <summary>
		/// Attempts to read two bytes and extract an unsigned 13-bit binary value from them.
		/// If the buffer length is not large enough, an error will be thrown.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="bitOffset">The bit offset to get the value from.</param>
		public bool TryRead13(int offset, int bitOffset, out int value)
		{
			return Binary.TryFromBytes13(this.Data, this.Index + offset, bitOffset, out value);
		}

		/// <summary>
		/// Attempts to read two bytes and extract an unsigned 14-bit binary value from them.
		/// If the buffer length is not large enough, an error will be thrown.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="bitOffset">The bit offset to get the value from.</param>
		public bool TryRead14(int offset, int bitOffset, out int value)
		{
			return Binary.TryFromBytes14(this.Data, this.Index + offset, bitOffset, out value);
		}

		/// <summary>
		/// Attempts to read two bytes and extract an unsigned 15-bit binary value from them.
		/// If the buffer length is not large enough, an error will be thrown.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="bitOffset">The bit offset to get the value from.</param>
		public bool TryRead15(int offset, int bitOffset, out int value)
		{
			return Binary.TryFromBytes15(this.Data, this.Index + offset, bitOffset, out value);
		}

		/// <summary>
		/// Attempts to read two bytes into an unsigned 16-bit integer. If the buffer length is not
		/// large enough, an error will be thrown.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		public bool TryRead16(int offset, out int value)
		{
			// Multi-byte Try reads pass LittleEndian on, the same as the plain reads.
			return Binary.TryFromBytes16(this.Data, this.Index + offset, this.LittleEndian, out value);
		}

		/// <summary>
		/// Attempts to read three bytes and extract an unsigned 17-bit binary value from them.
		/// If the buffer length is not large enough, an error will be thrown.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="bitOffset">The bit offset to get the value from.</param>
		public bool TryRead17(int offset, int bitOffset, out int value)
		{
			return Binary.TryFromBytes17(this.Data, this.Index + offset, bitOffset, out value);
		}

		/// <summary>
		/// Attempts to read three bytes and extract an unsigned 18-bit binary value from them.
		/// If the buffer length is not large enough, an error will be thrown.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="bitOffset">The bit offset to get the value from.</param>
		public bool TryRead18(int offset, int bitOffset, out int value)
		{
			return Binary.TryFromBytes18(this.Data, this.Index + offset, bitOffset, out value);
		}

		/// <summary>
		/// Attempts to read three bytes and extract an unsigned 19-bit binary value from them.
		/// If the buffer length is not large enough, an error will be thrown.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="bitOffset">The bit offset to get the value from.</param>
		public bool TryRead19(int offset, int bitOffset, out int value)
		{
			return Binary.TryFromBytes19(this.Data, this.Index + offset, bitOffset, out value);
		}

		/// <summary>
		/// Attempts to read three bytes and extract an unsigned 20-bit binary value from them.
		/// If the buffer length is not large enough, an error will be thrown.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="bitOffset">The bit offset to get the value from.</param>
		public bool TryRead20(int offset, int bitOffset, out int value)
		{
			return Binary.TryFromBytes20(this.Data, this.Index + offset, bitOffset, out value);
		}

		/// <summary>
		/// Attempts to read three bytes and extract an unsigned 21-bit binary value from them.
		/// If the buffer length is not large enough, an error will be thrown.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="bitOffset">The bit offset to get the value from.</param>
		public bool TryRead21(int offset, int bitOffset, out int value)
		{
			return Binary.TryFromBytes21(this.Data, this.Index + offset, bitOffset, out value);
		}

		/// <summary>
		/// Attempts to read three bytes and extract an unsigned 22-bit binary value from them.
		/// If the buffer length is not large enough, an error will be thrown.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="bitOffset">The bit offset to get the value from.</param>
		public bool TryRead22(int offset, int bitOffset, out int value)
		{
			return Binary.TryFromBytes22(this.Data, this.Index + offset, bitOffset, out value);
		}

		/// <summary>
		/// Attempts to read three bytes and extract an unsigned 23-bit binary value from them.
		/// If the buffer length is not large enough, an error will be thrown.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		/// <param name="bitOffset">The bit offset to get the value from.</param>
		public bool TryRead23(int offset, int bitOffset, out int value)
		{
			return Binary.TryFromBytes23(this.Data, this.Index + offset, bitOffset, out value);
		}

		/// <summary>
		/// Attempts to read three bytes into an unsigned 24-bit integer. If the buffer length is
		/// not large enough, an error will be thrown.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		public bool TryRead24(int offset, out int value)
		{
			return Binary.TryFromBytes24(this.Data, this.Index + offset, this.LittleEndian, out value);
		}

		/// <summary>
		/// Attempts to read four bytes into an unsigned 32-bit integer. If the buffer length is not
		/// large enough, an error will be thrown.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		public bool TryRead32(int offset, out long value)
		{
			return Binary.TryFromBytes32(this.Data, this.Index + offset, this.LittleEndian, out value);
		}

		/// <summary>
		/// Attempts to read five bytes and extract an unsigned 40-bit binary value from them.
		/// If the buffer length is not large enough, an error will be thrown.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		public bool TryRead40(int offset, out long value)
		{
			return Binary.TryFromBytes40(this.Data, this.Index + offset, this.LittleEndian, out value);
		}

		/// <summary>
		/// Attempts to read six bytes and extract an unsigned 48-bit binary value from them.
		/// If the buffer length is not large enough, an error will be thrown.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		public bool TryRead48(int offset, out long value)
		{
			return Binary.TryFromBytes48(this.Data, this.Index + offset, this.LittleEndian, out value);
		}

		/// <summary>
		/// Attempts to read seven bytes and extract an unsigned 56-bit binary value from them.
		/// If the buffer length is not large enough, an error will be thrown.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		public bool TryRead56(int offset, out long value)
		{
			return Binary.TryFromBytes56(this.Data, this.Index + offset, this.LittleEndian, out value);
		}

		/// <summary>
		/// Attempts to read eight bytes and extract an unsigned 64-bit binary value from them. If
		/// the buffer length is not large enough, an error will be thrown.
		/// </summary>
		/// <param name="offset">The index offset to get the value from.</param>
		public bool TryRead64(int offset, out long value)
		{
			return Binary.TryFromBytes64(this.Data, this.Index + offset, this.LittleEndian, out value);
		}

		/// <summary>
		/// In-place 8-bit "and" operation. The sub-array retained the same index and length.
		/// </summary>
		/// <param name="value">The value to "and" with.</param>
		/// <param name="offset">The index offset to "and" at.</param>
		public bool And(int value, int offset)
		{
			// A read-modify-write of one byte. Only the low 8 bits that Write8 stores end up in
			// the buffer, and the result reports whether that write succeeded.
			return this.Write8(this.Read8(offset) & value, offset);
		}

		/// <summary>
		/// In-place 8-bit "or" operation. The sub-array retained the same index and length.
		/// </summary>
		/// <param name="value">The value to "or" with.</param>
		/// <param name="offset">The index offset to "or" at.</param>
		public bool Or(int value, int offset)
		{
			return this.Write8(this.Read8(offset) | value, offset);
		}

		/// <summary>
		/// In-place 8-bit "xor" operation. The sub-array retained the same index and length.
		/// </summary>
		/// <param name="value">The value to "xor" with.</param>
		/// <param name="offset">The index offset to "xor" at.</param>
		public bool Xor(int value, int offset)
		{
			return this.Write8(this.Read8(offset) ^ value, offset);
		}

		/// <summary>
		/// Checks that two sequences are equal.
		/// </summary>
		private static void CheckSequenceEqual(byte[] test, byte[] actual)
		{
			// Different lengths fail before any bytes are compared.
			if (test.Length != actual.Length)
			{
				throw new System.Exception("Sequence not equal.");
			}
			for (int i = 0; i < test.Length; i++)
			{
				if (test[i] != actual[i])
				{
					throw new System.Exception("Seqeunce not equal.");
				}
			}
		}

		/// <summary>
		/// Checks that a condition is true.
		/// </summary>
		private static void Check(bool condition)
		{
			// Uses a fixed message so callers that only check a condition need not supply one.
			DataBuffer.Check(condition, "Condition failed.");
		}

		/// <summary>
		/// Checks that a condition is true, and throws with the message if not.
		/// </summary>
		private static void Check(bool condition, string message)
		{
			if (!condition)
			{
				throw new System.Exception(message);
			}
		}

        // *** JSON METHODS ***

        /// <summary>
        /// Creates a JSON representation of this buffer.
        /// </summary>
        public string ToJson()
        {
            return DataBuffer.ToJson(this);
        }

        /// <summary>
        /// Creates a JSON representation of this buffer.
        /// </summary>
        public static string ToJson(DataBuffer dataBuffer)
        {
            // The delegate reads from dataBuffer rather than obj. Both refer to the same buffer in
            // this call.
            return JsonSerializer.SerializeObject<DataBuffer>(dataBuffer, delegate (DataBuffer obj, System.Collections.Generic.Dictionary<string, string> jsonObject)
            {
                // The window is compacted into a fresh array, which is why index is always written
                // as 0 and length as the compacted size. A round trip yields a buffer that owns
                // exactly these bytes.
                byte[] bytes = dataBuffer.ToArray(); // make expansive array
                jsonObject["data"] = Base64.Encode(bytes); // add base64 string to json object
                jsonObject["index"] = JsonSerializer.SerializeInteger(0);
                jsonObject["length"] = JsonSerializer.SerializeInteger(bytes.Length);
                jsonObject["littleEndian"] = JsonSerializer.SerializeBoolean(dataBuffer.LittleEndian);
            });
        }

        /// <summary>
        /// Creates a buffer from JSON.
        /// </summary>
        public static DataBuffer FromJson(string dataBufferJson)
        {
            return JsonSerializer.DeserializeObject<DataBuffer>(dataBufferJson, delegate ()
            {
                // Properties start at defaults until the matching keys arrive. A missing "data"
                // key leaves InnerData null, so Data later throws.
                return new DataBuffer(); // empty constructor
            }, delegate (DataBuffer dataBuffer, string name, string valueJson)
            {
                switch (name)
                {
                    case "data":
                        // Properties may arrive in any order. Each one only assigns a field and
                        // none depends on another being set first.
                        dataBuffer.InnerData = Base64.Decode(valueJson);
                        break;
                    case "index":
                        // The value is cast to int, so a JSON integer outside the int range wraps.
                        dataBuffer.Index = (int)JsonSerializer.DeserializeInteger(valueJson);
                        break;
                    case "length":
                        dataBuffer.Length = (int)JsonSerializer.DeserializeInteger(valueJson);
                        break;
                    case "littleEndian":
                        dataBuffer.LittleEndian = (bool)JsonSerializer.DeserializeBoolean(valueJson);
                        break;
                    // Keys other than the four written by ToJson are skipped.
                    default:
                        // ignore unsupported property
                        break;
                }
            });
        }

        /// <summary>
        /// Creates a JSON array representation of buffer array.
        /// </summary>
        public static string ToJsonArray(DataBuffer[] dataBuffers)
        {
            // Each element is serialized with the single-buffer ToJson, so each is compacted to
            // index 0.
            return JsonSerializer.SerializeObjectArray<DataBuffer>(dataBuffers, ToJson);
        }

        /// <summary>
        /// Creates a buffer array from JSON.
        /// </summary>
        public static DataBuffer[] FromJsonArray(string dataBuffersJson)
        {
            System.Collections.Generic.List<DataBuffer> arrayList = JsonSerializer.DeserializeObjectArray<DataBuffer>(dataBuffersJson, FromJson);
            // A null list from the serializer is passed on as null rather than as an empty array.
            return arrayList == null ? null : arrayList.ToArray();
        }
    }
}
