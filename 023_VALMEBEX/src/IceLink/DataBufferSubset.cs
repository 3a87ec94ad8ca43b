using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// Represents a subset of a <see cref="DataBuffer" />.
	/// </summary>
    [ComVisible(true)]
    public class DataBufferSubset : DataBuffer
	{
		/// <summary>
		/// Gets the parent buffer.
		/// </summary>
		/// <value>The parent buffer.</value>
		public DataBuffer Parent { get; private set; }

		/// <summary>
		/// Gets the raw data.
		/// </summary>
		/// <value>The raw data.</value>
		public override byte[] Data
		{
			get { return Parent.Data; }
		}

		/// <summary>
		/// Gets a value indicating whether this buffer is a subset.
		/// </summary>
		/// <value><c>true</c> if this buffer is a subset; otherwise, <c>false</c>.</value>
		public override bool IsSubset
		{
			get { return true; }
		}

		/// <summary>
		/// Gets a value indicating whether this buffer is pooled.
		/// </summary>
		/// <value><c>true</c> if this buffer is pooled; otherwise, <c>false</c>.</value>
		public override bool IsPooled
		{
			get { return Parent.IsPooled; }
		}

		/// <summary>
		/// Passes null data to the base; all storage is read through Parent, with index and length
		/// relative to the parent.
		/// </summary>
		internal DataBufferSubset(DataBuffer buffer, int index, int length)
			: base(null, index, length, buffer.LittleEndian)
		{
			Parent = buffer;
		}

        /// <summary>
        /// Appends a buffer.
        /// </summary>
		/// <param name="buffer">The buffer to append.</param>
		/// <returns>The stitched buffer.</returns>
        public override DataBuffer Append(DataBuffer buffer)
        {
            // A subset shares its parent's array, so growing it would have to change memory other
            // views may be using.
            throw new Exception("Cannot append to a DataBuffer subset.");
        }

        /// <summary>
        /// Increments the reference counter.
        /// </summary>
        /// <returns>The buffer.</returns>
        public override DataBuffer Keep()
        {
            // Counting is delegated so that keeping a subset keeps the parent's array alive, and
            // for a pooled parent it throws once that parent is invalidated.
            Parent.Keep(); // Parent is responsible for counting
            return this;
        }

        /// <summary>
        /// Decrements the reference counter.
        /// </summary>
        /// <returns>The buffer.</returns>
        public override DataBuffer Free()
        {
            Parent.Free(); // Parent is responsible for counting
            return this;
		}

        /// <summary>
        /// Extracts a buffer.
        /// </summary>
		/// <param name="offset">The offset.</param>
		/// <returns>The subset of the buffer.</returns>
        public override DataBuffer Subset(int offset)
        {
            // Offsets are rebased onto the parent, so subsets of subsets stay one level deep. With
            // Index 10, Length 20 and offset 5, the result covers parent bytes 15 to 34, 15 bytes
            // long.
            return Parent.Subset(offset + Index, Length - offset);
        }

        /// <summary>
        /// Extracts a buffer.
        /// </summary>
		/// <param name="offset">The offset.</param>
		/// <param name="length">The length.</param>
		/// <returns>The subset of the buffer.</returns>
        public override DataBuffer Subset(int offset, int length)
        {
             // The new subset refers to the parent directly, not to this view, so freeing it
             // releases the parent too.
             return Parent.Subset(offset + Index, length);
		}

        /// <summary>
        /// Appends a buffer.
        /// </summary>
		/// <param name="buffers">The buffers to append.</param>
		/// <returns>The stitched buffer.</returns>
        public override DataBuffer Append(DataBuffer[] buffers)
        {
            throw new Exception("Cannot append to a DataBuffer subset.");
        }

        /// <summary>
        /// Prepends a buffer.
        /// </summary>
		/// <param name="buffer">The buffer to prepend.</param>
		/// <returns>The stitched buffer.</returns>
        public override DataBuffer Prepend(DataBuffer buffer)
        {
            throw new Exception("Cannot prepend to a DataBuffer subset.");
        }

        /// <summary>
        /// Prepends a buffer.
        /// </summary>
		/// <param name="buffers">The buffers to prepend.</param>
        public override void Prepend(DataBuffer[] buffers)
        {
            throw new Exception("Cannot prepend to a DataBuffer subset.");
        }
    }
}
