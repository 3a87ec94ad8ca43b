using System;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Provides buffer management and framing of data.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class DataBufferFramer
    {
        private int _ReadIndex;
        private int _WriteIndex;
        private DataBuffer _DataBuffer;

        /// <summary>
        /// Creates a new DataBufferFramer.
        /// </summary>
        public DataBufferFramer()
        {
            // Starts from a 4096-byte pooled buffer. Write doubles this capacity as needed, and
            // Read compacts into a buffer of the same length, so it never shrinks.
            _DataBuffer = DataBufferPool.Instance.Take(4096);
        }

        /// <summary>
        /// Destroys the framer instance.
        /// </summary>
        public void Destroy()
        {
            _DataBuffer.Free();
        }

        /// <summary>
        /// The current footprint in bytes.
        /// </summary>
        public Int32 Footprint
        {
            get
            {
                // This is the capacity of the internal buffer, not the count of unread bytes; see
                // AvailableLength for that.
                return _DataBuffer.Length;
            }
        }

        /// <summary>
        /// Gets the data buffer representing the available data.
        /// </summary>
        public DataBuffer AvailableDataBuffer
        {
            get
            {
                return _DataBuffer.Subset(_ReadIndex, AvailableLength);
            }
        }

        /// <summary>
        /// Gets the length of available data.
        /// </summary>
        /// <returns>The length of the available data in bytes.</returns>
        public Int32 AvailableLength
        {
            get
            {
                return _WriteIndex - _ReadIndex;
            }
        }

        /// <summary>
        /// Gets a hex string that represents the unread data in the buffer.
        /// </summary>
        public String GetHexString()
        {
            return _DataBuffer.Subset(_ReadIndex, AvailableLength).ToHexString();
        }

        /// <summary>
        /// Writes some data.
        /// </summary>
        /// <param name="dataBuffer">The data to write.</param>
        public void Write(DataBuffer dataBuffer)
        {
            //if incoming data would overrun the buffer:
            while (_WriteIndex + dataBuffer.Length > _DataBuffer.Length)
            {
                //create a new buffer twice as big
                var newDataBuffer = DataBuffer.Allocate(_DataBuffer.Length * 2);

                //fill it with data from the old buffer
                newDataBuffer.Write(_DataBuffer);

                //free the old buffer and use the new buffer
                _DataBuffer.Free();
                _DataBuffer = newDataBuffer;
            }

            // After the loop the buffer can hold the incoming bytes, e.g. write index 4000 plus
            // 10000 bytes grows 4096 to 8192 and then to 16384.
            _DataBuffer.Write(dataBuffer, _WriteIndex);
            _WriteIndex += dataBuffer.Length;
        }

        /// <summary>
        /// Reads some data.
        /// </summary>
        /// <param name="getFrameLength">A client-defined function that returns the total length of the first frame within the given buffer.</param>
        /// <returns>The data if it is able to be read; otherwise <c>null</c>.</returns>
        public DataBuffer Read(Function1<DataBuffer, Int32> getFrameLength)
        {
            // The callback is only called when unread bytes exist, and it sees them starting at
            // the first unread byte.
            if (AvailableLength > 0)
            {
                //get the length of the next frame
                var frameLength = getFrameLength.Invoke(AvailableDataBuffer);

                //if the frame length is acceptable:
                if (frameLength > 0 && frameLength <= AvailableLength)
                {
                    //take the subset
                    var frameDataBuffer = _DataBuffer.Subset(_ReadIndex, frameLength);

                    //mark the frame as read
                    _ReadIndex += frameLength;

                    //return the subset
                    return frameDataBuffer;
                }
            }

            //if read index used at least once:
            if (_ReadIndex > 0)
            {
                //create a new buffer
                var newDataBuffer = DataBufferPool.Instance.Take(_DataBuffer.Length);
                // Compaction runs only when no frame can be returned, so several frames already in
                // the buffer are handed out without copying.
                newDataBuffer.Write(AvailableDataBuffer);

                //free the old buffer and use the new buffer
                _DataBuffer.Free();
                _DataBuffer = newDataBuffer;
                // Indexes shift by the consumed amount, e.g. read 100 and write 150 become read 0
                // and write 50.
                _WriteIndex -= _ReadIndex;

                //reset read index
                _ReadIndex = 0;
            }

            //return nothing
            return null;
        }
    }
}
