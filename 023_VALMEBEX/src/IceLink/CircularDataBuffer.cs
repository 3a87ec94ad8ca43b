using System;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// A ring of bytes that received data is appended to and read from the front; it grows when
    /// an append does not fit.
    /// </summary>
    public class CircularDataBuffer
    {
        private byte[] _Data;
        private int _Start;
        private int _Length;

        /// <summary>
        /// The number of bytes held.
        /// </summary>
        public int Length
        {
            get { return _Length; }
        }

        private CircularDataBuffer(int capacity)
        {
            _Data = new byte[Math.Max(capacity, 1)];
        }

        public static CircularDataBuffer Create(int capacity)
        {
            return new CircularDataBuffer(capacity);
        }

        public void AppendDataBuffer(DataBuffer buffer)
        {
            AppendBytes(buffer.Data, buffer.Index, buffer.Length);
        }

        private void AppendBytes(byte[] bytes, int index, int length)
        {
            if (_Length + length > _Data.Length)
            {
                int capacity = _Data.Length;
                while (capacity < _Length + length)
                {
                    capacity *= 2;
                }
                var data = ToArray();
                _Data = new byte[capacity];
                System.Buffer.BlockCopy(data, 0, _Data, 0, data.Length);
                _Start = 0;
            }
            int end = (_Start + _Length) % _Data.Length;
            int first = Math.Min(length, _Data.Length - end);
            System.Buffer.BlockCopy(bytes, index, _Data, end, first);
            System.Buffer.BlockCopy(bytes, index + first, _Data, 0, length - first);
            _Length += length;
        }

        /// <summary>
        /// Drops count bytes from the front.
        /// </summary>
        public void Discard(int count)
        {
            count = Math.Min(count, _Length);
            _Start = (_Start + count) % _Data.Length;
            _Length -= count;
        }

        /// <summary>
        /// Copies the bytes held, front first.
        /// </summary>
        public byte[] ToArray()
        {
            var result = new byte[_Length];
            int first = Math.Min(_Length, _Data.Length - _Start);
            System.Buffer.BlockCopy(_Data, _Start, result, 0, first);
            System.Buffer.BlockCopy(_Data, 0, result, first, _Length - first);
            return result;
        }
    }
}
