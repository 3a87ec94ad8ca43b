using System;

namespace VALMEBEX.IceLink.Virtual
{
    /// <summary>
    /// Delayed buffer assistant class for <see cref="RandomizerTransport"/>.
    /// </summary>
    internal class DelayedBuffer
    {
        /// <summary>
        /// Gets or sets the DataBuffer.
        /// </summary>
        public DataBuffer Buffer { get; set; }

        /// <summary>
        /// Gets or sets the current timestamp.
        /// </summary>
        public Int64 Timestamp { get; set; }

        /// <summary>
        /// Constructs a DelayedBuffer with an input buffer and timestamp.
        /// </summary>
        /// <param name="buffer">The buffer.</param>
        /// <param name="timestamp">The timestamp at which the buffer is ready.</param>
        public DelayedBuffer(DataBuffer buffer, Int64 timestamp)
        {
            this.Buffer = buffer;
            this.Timestamp = timestamp;
        }

        /// <summary>
        /// Determines whether or not this buffer is ready to be sent at the specified
        /// timestamp.
        /// </summary>
        /// <param name="timestamp">A timestamp.</param>
        /// <returns>True if the buffer is ready to be sent, false otherwise.</returns>
        public bool IsReady(Int64 timestamp)
        {
            // Becomes ready at exactly its timestamp as well as after it. Timestamps are DateTime
            // ticks in UTC, matching the values RandomizerTransport stores.
            if (this.Timestamp <= timestamp)
            {
                return true;
            }
            return false;
        }
    }
}
