using System;
using VALMEBEX;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// A circular buffer.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class CircularBuffer
    {
        /// <summary>
        /// The internal data buffer.
        /// </summary>
        private DataBuffer _Buffer;

        /// <summary>
        /// Determines whether readings are allowed.
        /// </summary>
        private bool _allowRead;

        /// <summary>
        /// The length.
        /// </summary>
        public int Length
        {
            get
            {
                return _Buffer.Length;
            }
        }

        /// <summary>
        /// The read offset.
        /// </summary>
        public int ReadOffset { get; private set; }

        /// <summary>
        /// The write offset.
        /// </summary>
        public int WriteOffset { get; private set; }

        /// <summary>
        /// The available number of bytes to read.
        /// </summary>
        public int Available
        {
            get
            {
                return (WriteOffset - ReadOffset + Length) % Length;
            }
        }

        /// <summary>
        /// Latency, in bytes.
        /// </summary>
        public int Latency { get; private set; }

        /// <summary>
        /// Whether little endian.
        /// </summary>
        public bool LittleEndian { get; private set; }

        /// <summary>
        /// Creates a new circular buffer instance.
        /// </summary>
        /// <param name="length">The length.</param>
        /// <param name="latency">The latency, in bytes.</param>
        public CircularBuffer(int length, int latency) : this(length, latency, false) { }

        /// <summary>
        /// Creates a new circular buffer instance.
        /// </summary>
        /// <param name="length">The length.</param>
        /// <param name="latency">The latency, in bytes.</param>
        /// <param name="littleEndian">Whether little endian.</param>
        public CircularBuffer(int length, int latency, bool littleEndian)
        {
            // A positive length is required, since both offsets are reduced modulo Length and a
            // zero would divide by zero.
            if (length <= 0) { throw new Exception("Cannot create a circular buffer with no length."); }
            _Buffer = DataBuffer.Allocate(length, littleEndian);
            ReadOffset = 0;
            WriteOffset = latency;
            Latency = latency;
            LittleEndian = littleEndian;
        }

        /// <summary>
        /// Reads the specified number of bytes.
        /// </summary>
        /// <param name="length">The number of bytes to read.</param>
        public DataBuffer Read(int length)
        {
            // can't read what this circular buffer doesn't have
            if (length > Length) { return null; }

            // create a data buffer to contain output
            DataBuffer dataBuffer = DataBuffer.Allocate(length, LittleEndian);
            // Until a write has put the write offset at least Latency past the read offset, the
            // read offset stays put and the block is returned as allocated. Once set, the flag is
            // never cleared.
            if (_allowRead)
            {
                // read the data, can we read all of the data at once?
                if (ReadOffset + length <= Length)
                {
                    dataBuffer.Write(_Buffer.Subset(ReadOffset, length), 0);

                    // destroy what we read
                    _Buffer.Set(0, ReadOffset, length);
                }
                else
                {
                    // read the first half
                    int firstLength = _Buffer.Length - ReadOffset;
                    // This read wraps. With Length 10, ReadOffset 8 and 5 bytes requested, 2 bytes
                    // come from the end and 3 from the start.
                    int secondLength = length - firstLength;
                    dataBuffer.Write(_Buffer.Subset(ReadOffset, firstLength), 0);
                    dataBuffer.Write(_Buffer.Subset(0, secondLength), firstLength);

                    // destroy the first half
                    _Buffer.Set(0, ReadOffset, firstLength);
                    // Read bytes are zeroed, so a later read over them yields zeros rather than
                    // old data.
                    _Buffer.Set(0, 0, secondLength);
                }
                // Continuing the example, the read offset becomes (8 + 5) % 10 = 3.
                ReadOffset = (ReadOffset + length) % Length;
            }
            return dataBuffer;
        }

        /// <summary>
        /// Writes the specified data.
        /// </summary>
        /// <param name="buffer">The buffer to write.</param>
        public void Write(DataBuffer buffer)
        {
            // write the data we need to write
            int offset = 0;
            while (offset < buffer.Length)
            {
                // how much can we manage right now?
                int length = 0;
                // Each chunk stops at the end of the buffer. For example, writing 5 bytes at
                // WriteOffset 7 of 10 takes 3 bytes, then 2 from offset 0.
                if (buffer.Length - offset < (Length - WriteOffset)) { length = buffer.Length - offset; }
                else { length = (Length - WriteOffset); }

                // write
                _Buffer.Write(buffer.Subset(offset, length), WriteOffset);
                // The modulo returns the offset to 0 when a chunk ends exactly at Length. Input
                // longer than Length laps the buffer and overwrites unread bytes.
                WriteOffset = (WriteOffset + length) % Length;
                offset += length;
            }

            // set allow read
            if (!_allowRead && WriteOffset >= ReadOffset + Latency) { _allowRead = true; }
        }
    }
}
