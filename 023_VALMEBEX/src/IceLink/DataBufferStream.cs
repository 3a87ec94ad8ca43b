using System;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// A cursor over a data buffer: bit-wise reads (most significant bit first) for payload
    /// descriptors, and byte-wise writes that grow the buffer for headers and file data.
    /// </summary>
    public class DataBufferStream
    {
        private DataBuffer _Buffer;
        private int _Length;
        private int _BitOffset;

        /// <summary>
        /// The byte position; a partly read byte counts as read.
        /// </summary>
        public int Position
        {
            get { return _BitOffset == 0 ? _Position : _Position + 1; }
            set
            {
                _Position = value;
                _BitOffset = 0;
            }
        }
        private int _Position;

        /// <summary>
        /// The buffer, cut to the bytes written when the stream was made for writing.
        /// </summary>
        public DataBuffer Buffer
        {
            get { return _Length == _Buffer.Length ? _Buffer : _Buffer.Subset(0, _Length); }
        }

        /// <summary>
        /// Reads from an existing buffer.
        /// </summary>
        public DataBufferStream(DataBuffer buffer)
        {
            _Buffer = buffer;
            _Length = buffer.Length;
        }

        /// <summary>
        /// Writes into a new buffer of the given starting capacity, in network byte order.
        /// </summary>
        public DataBufferStream(int capacity)
            : this(capacity, false)
        {
        }

        public DataBufferStream(int capacity, bool littleEndian)
        {
            _Buffer = DataBuffer.Allocate(Math.Max(capacity, 1), littleEndian);
            _Length = 0;
        }

        public bool Read1()
        {
            return ReadBits(1) == 1;
        }

        public int Read2()
        {
            return ReadBits(2);
        }

        public int Read3()
        {
            return ReadBits(3);
        }

        public int Read4()
        {
            return ReadBits(4);
        }

        public int Read7()
        {
            return ReadBits(7);
        }

        public int Read8()
        {
            return ReadBits(8);
        }

        public int Read15()
        {
            return ReadBits(15);
        }

        public int Read16()
        {
            return ReadBits(16);
        }

        /// <summary>
        /// Skips the rest of a partly read byte.
        /// </summary>
        public void NextByte()
        {
            if (_BitOffset != 0)
            {
                _Position++;
                _BitOffset = 0;
            }
        }

        private int ReadBits(int count)
        {
            int value = 0;
            for (int i = 0; i < count; i++)
            {
                int b = _Buffer.Read8(_Position);
                value = (value << 1) | ((b >> (7 - _BitOffset)) & 1);
                _BitOffset++;
                if (_BitOffset == 8)
                {
                    _BitOffset = 0;
                    _Position++;
                }
            }
            return value;
        }

        public void Write8(int value)
        {
            Ensure(1);
            _Buffer.Write8(value, _Position);
            Advance(1);
        }

        public void Write16(int value)
        {
            Ensure(2);
            _Buffer.Write16(value, _Position);
            Advance(2);
        }

        public void Write32(long value)
        {
            Ensure(4);
            _Buffer.Write32(value, _Position);
            Advance(4);
        }

        public void Write64(long value)
        {
            Ensure(8);
            _Buffer.Write64(value, _Position);
            Advance(8);
        }

        public void WriteBytes(byte[] bytes)
        {
            WriteBytes(bytes, 0, bytes.Length);
        }

        public void WriteBytes(byte[] bytes, int index, int length)
        {
            Ensure(length);
            _Buffer.WriteBytes(bytes, index, length, _Position);
            Advance(length);
        }

        private void Advance(int count)
        {
            _Position += count;
            _BitOffset = 0;
            if (_Position > _Length)
            {
                _Length = _Position;
            }
        }

        /// <summary>
        /// Doubles the capacity until count more bytes fit at the position.
        /// </summary>
        private void Ensure(int count)
        {
            int needed = _Position + count;
            if (needed <= _Buffer.Length)
            {
                return;
            }
            int capacity = _Buffer.Length;
            while (capacity < needed)
            {
                capacity *= 2;
            }
            var grown = DataBuffer.Allocate(capacity, _Buffer.LittleEndian);
            grown.Write(_Buffer.Subset(0, _Length), 0);
            _Buffer = grown;
        }
    }
}
