using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// A source description control frame.
    /// </summary>
    [ComVisible(true)]
    public class SdesControlFrame : MediaControlFrame
    {
        /// <summary>
        /// The registered payload type (PT) of the SDES control frame.
        /// </summary>
        public static int RegisteredPayloadType { get { return 202; } }

        /// <summary>
        /// The fixed RTCP header length.
        /// </summary>
        public static new int FixedPayloadHeaderLength { get { return 0; } }

        /// <summary>
        /// Gets the number of source description chunks.
        /// </summary>
        /// <value>The number of source description chunks.</value>
        public int SourceCount { get { return Byte1Last5Bits; } private set { Byte1Last5Bits = value; } }

        /// <summary>
        /// Gets the source description chunks.
        /// </summary>
        /// <value>The source description chunks.</value>
        public SdesChunk[] Chunks { get; private set; }

        /// <summary>
        /// Initializes a new instance of the <see cref="SdesControlFrame" /> class.
        /// </summary>
        public SdesControlFrame()
            : this(new SdesChunk[0])
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="SdesControlFrame" /> class using the specified buffer.
        /// </summary>
        /// <param name="buffer">The buffer.</param>
        public SdesControlFrame(DataBuffer buffer)
            : base(buffer)
        {
            // The payload type is written after the base has parsed the header, so a parsed frame
            // always reports 202.
            PayloadType = RegisteredPayloadType;

            var sourceCount = SourceCount;
            var sourceCountMinusOne = sourceCount - 1;
            // Chunks start after the 4-byte RTCP header.
            var offset = 4;

            var chunks = new SdesChunk[sourceCount];
            // The count comes from the 5-bit header field, so a frame holds at most 31 chunks.
            // Each chunk advances offset by its own padded Length.
            for (var i = 0; i <= sourceCountMinusOne; i++)
            {
                var chunk = new SdesChunk(buffer, offset);
                chunks[i] = chunk;

                offset += chunk.Length;
            }

            Chunks = chunks;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="SdesControlFrame" /> class using the specified chunk.
        /// </summary>
        /// <param name="chunk">The source description chunk.</param>
        public SdesControlFrame(SdesChunk chunk)
            : this(chunk == null ? null : new SdesChunk[] { chunk })
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="SdesControlFrame" /> class using the specified chunk.
        /// </summary>
        /// <param name="chunks">The source description chunks.</param>
        public SdesControlFrame(SdesChunk[] chunks)
        {
            // Chunk buffers are copied into this frame's buffer. Later edits to a chunk do not
            // reach the frame.
            Chunks = chunks;

            var length = FixedHeaderLength; // header

            foreach (var chunk in chunks)
            {
                length += chunk.DataBuffer.Length;
            }

            DataBuffer = DataBuffer.Allocate(length);

            SourceCount = chunks.Length;
            PayloadType = RegisteredPayloadType;
            // The payload length excludes the fixed header. Chunk buffers are already 32-bit
            // padded.
            PayloadLengthWithPadding = length - FixedHeaderLength;

            var offset = FixedHeaderLength;
            foreach (var chunk in chunks)
            {
                DataBuffer.Write(chunk.DataBuffer, offset);
                offset += chunk.DataBuffer.Length;
            }
        }
    }
}
