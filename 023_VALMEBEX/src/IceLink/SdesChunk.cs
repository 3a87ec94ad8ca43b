using System;
using System.Runtime.InteropServices;
using System.Collections.Generic;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// A source description chunk.
    /// </summary>
    [ComVisible(true)]
    public class SdesChunk
    {
        /// <summary>
        /// The fixed RTCP header length.
        /// </summary>
        public static int FixedPayloadHeaderLength { get { return 4; } } // synchronization source

        /// <summary>
        /// Gets the data buffer.
        /// </summary>
        /// <value>The data buffer.</value>
        public DataBuffer DataBuffer { get; private set; }

        /// <summary>
        /// Gets or sets the synchronization source.
        /// </summary>
        /// <value>The synchronization source.</value>
        public long SynchronizationSource { get { return DataBuffer.Read32(0); } set { DataBuffer.Write32(value, 0); } }

        /// <summary>
        /// Gets the source description items.
        /// </summary>
        /// <value>The source description items.</value>
        public SdesItem[] SourceDescriptionItems { get; private set; }

        /// <summary>
        /// Gets the length.
        /// </summary>
        /// <value>The length.</value>
        internal int Length { get; private set; }

        /// <summary>
        /// Initializes a new instance of the <see cref="SdesChunk" /> class using the specified buffer.
        /// </summary>
        /// <param name="buffer">The buffer.</param>
        public SdesChunk(DataBuffer buffer)
            : this(buffer, 0)
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="SdesChunk" /> class using the specified buffer.
        /// </summary>
        /// <param name="buffer">The buffer.</param>
        /// <param name="offset">The offset.</param>
        internal SdesChunk(DataBuffer buffer, int offset)
        {
            // Chunk boundaries are measured from this start so that Length is relative to the
            // chunk, not to the enclosing packet.
            var start = offset;
            // This checks the whole buffer's length, not the bytes remaining after offset, so a
            // chunk near the end of a packet can pass this check and still be short.
            if (buffer.Length < FixedPayloadHeaderLength)
            {
                throw new Exception(String.Format("DataBuffer must be at least {0} bytes for an SDES chunk.", FixedPayloadHeaderLength.ToString()));
            }

            // Items begin right after the 4-byte synchronization source.
            offset += FixedPayloadHeaderLength;
            var items = new List<SdesItem>();

            while (offset < buffer.Length)
            {
                var itemStart = offset;

                var type = buffer.Read8(offset);
                offset++;

                // A zero type byte ends the item list; the chunk is then padded out to the next
                // 32-bit boundary.
                if (type == 0) // end of items
                {
                    // Padding is computed from the absolute offset, so it aligns within the
                    // buffer. For example, a terminator ending at offset 13 gives 4 - 1 = 3
                    // padding bytes, making the chunk end at 16.
                    var paddingLength = 4 - (offset % 4);
                    // An offset already on a 4-byte boundary would give 4; it is folded to 0 so
                    // that no extra word is added.
                    paddingLength = (paddingLength == 4) ? 0 : paddingLength;

                    // Length is assigned here on reaching the terminator. If the loop leaves any
                    // other way, Length is set after the loop.
                    Length = (offset + paddingLength) - start;
                    break;
                }

                // A type byte with no length byte after it cannot be read as an item, so parsing
                // stops and keeps the items read so far.
                if (offset >= buffer.Length)
                {
                    _log.Warn(String.Format("Malformed SDES chunk of type {0}.", type.ToString()));
                    break;
                }

                var length = buffer.Read8(offset);
                offset++;

                // The comparison uses >=, so an item whose text would end exactly at the buffer
                // end is also treated as malformed.
                if (offset + length >= buffer.Length)
                {
                    _log.Warn(String.Format("Malformed SDES chunk of type {0} and length {1}.", type.ToString(), length.ToString()));
                    break;
                }

                // Each item keeps its 2-byte type and length header, so SdesItem can read them at
                // positions 0 and 1.
                items.Add(new SdesItem(buffer.Subset(itemStart, 2 + length)));

                offset += length;
            }

            // When no terminator was found, the chunk takes the rest of the buffer.
            if (Length == 0)
            {
                Length = buffer.Length - start;
            }

            SourceDescriptionItems = items.ToArray();
            DataBuffer = buffer.Subset(start, Length);
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="SdesChunk" /> class using the specified source description item.
        /// </summary>
        /// <param name="synchronizationSource">The synchronization source.</param>
        /// <param name="sourceDescriptionItem">The source description item.</param>
        public SdesChunk(long synchronizationSource, SdesItem sourceDescriptionItem)
            : this(synchronizationSource, new SdesItem[] { sourceDescriptionItem })
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="SdesChunk" /> class using the specified array of source description items.
        /// </summary>
        /// <param name="synchronizationSource">The synchronization source.</param>
        /// <param name="sourceDescriptionItems">The array of source description items.</param>
        public SdesChunk(long synchronizationSource, SdesItem[] sourceDescriptionItems)
        {
            // The encoded size is the 4-byte synchronization source plus each item's full buffer,
            // including its header.
            var length = FixedPayloadHeaderLength; // syncronization source

            for (var i = 0; i < sourceDescriptionItems.Length; i++)
            {
                var sdesItem = sourceDescriptionItems[i];
                length += sdesItem.DataBuffer.Length;
            }

            // When length is already a multiple of 4 this adds a whole 4 bytes, never 0. For
            // example, 4 + 6 + 2 = 12 becomes 16. The padding bytes double as the zero terminator.
            var padding = 4 - (length % 4);
            length += padding;

            // The buffer must exist before the synchronization source setter runs, because that
            // setter writes into it.
            DataBuffer = DataBuffer.Allocate(length);

            SynchronizationSource = synchronizationSource;
            SourceDescriptionItems = sourceDescriptionItems;

            var offset = FixedPayloadHeaderLength;
            for (var i = 0; i < sourceDescriptionItems.Length; i++)
            {
                var sdesItem = sourceDescriptionItems[i];
                DataBuffer.Write(sdesItem.DataBuffer, offset);
                offset += sdesItem.DataBuffer.Length;
            }

            Length = length;
        }

        /// <summary>
        /// Gets the canonical name.
        /// </summary>
        /// <value>The canonical name.</value>
        public string CanonicalName
        {
            // Returns the first canonical-name item, or null if the chunk has none.
            get
            {
                foreach (var sdesItem in SourceDescriptionItems)
                {
                    if (sdesItem.Type == SdesItemType.CanonicalName)
                    {
                        return sdesItem.Text;
                    }
                }

                return null;
            }
        }

        /// <summary>
        /// Gets the MID.
        /// </summary>
        /// <value>The MID.</value>
        public string Mid
        {
            // Returns the first MID item, or null if the chunk has none.
            get
            {
                foreach (var sdesItem in SourceDescriptionItems)
                {
                    if (sdesItem.Type == SdesItemType.Mid)
                    {
                        return sdesItem.Text;
                    }
                }

                return null;
            }
        }

        private static ILog _log = Log.GetLogger(typeof(SdesChunk));
    }
}
