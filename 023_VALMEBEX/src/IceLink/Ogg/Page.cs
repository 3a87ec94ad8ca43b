using System;
using System.Linq;
using System.Text;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Ogg
{
    /// <summary>
    /// Represents an OGG page.
    /// </summary>
    [ComVisible(true)]
    public class Page
    {
        private const byte MaxSegmentCount = 255;
        private const byte MaxSegmentLength = 255;

        private static int[] CrcLookup;

        /// <summary>
        /// Gets or sets whether the current page is a continued packet.
        /// </summary>
        /// <value>
        /// Whether the current page is a continued packet.
        /// </value>
        public bool ContinuedPacket { get; set; }

        /// <summary>
        /// Gets or sets whether the current page is beginning of stream.
        /// </summary>
        /// <value>
        /// Whether the current page is beginning of stream.
        /// </value>
        public bool BeginningOfStream { get; set; }

        /// <summary>
        /// Gets or sets whether the current page is end of stream.
        /// </summary>
        /// <value>
        /// Whether the current page is end of stream.
        /// </value>
        public bool EndOfStream { get; set; }

        /// <summary>
        /// Gets or sets the absolute granule position.
        /// </summary>
        /// <value>
        /// The absolute granule position.
        /// </value>
        public int AbsoluteGranulePosition { get; set; }

        /// <summary>
        /// Gets or sets the stream serial number.
        /// </summary>
        /// <value>
        /// The stream serial number.
        /// </value>
        public int StreamSerialNumber { get; set; }

        /// <summary>
        /// Gets or sets the sequence number.
        /// </summary>
        /// <value>
        /// The sequence number.
        /// </value>
        public int SequenceNumber { get; set; }

        /// <summary>
        /// Gets or sets the page payload.
        /// </summary>
        /// <value>
        /// The page payload.
        /// </value>
        public byte[] Payload { get; set; }

        /// <summary>
        /// Initializes a new instance of the <see cref="Page" /> class.
        /// </summary>
        public Page()
        {
            StreamSerialNumber = 1;
        }

        /// <summary>
        /// Returns the current page as a byte array.
        /// </summary>
        public byte[] GetBytes()
        {
            byte headerType = 0;
            if (ContinuedPacket) headerType |= PageHeaderType.IsContinued;
            if (BeginningOfStream) headerType |= PageHeaderType.FirstPage;
            if (EndOfStream) headerType |= PageHeaderType.LastPage;

            var segmentCount = 0;
            // 27 is the fixed Ogg page header size before the segment table.
            var pageLength = 27;
            if (Payload != null)
            {
                // The payload plus one is divided by 255 so that a payload that is an exact
                // multiple of 255 gets a trailing zero-length segment that ends the packet. For
                // example, 510 bytes needs three segments: 255, 255 and 0.
                segmentCount = (int)MathAssistant.Ceil((Payload.Length + 1) / (double)MaxSegmentLength);
                if (segmentCount > MaxSegmentCount)
                    throw new Exception("Payload exceeds Ogg page limits, and Ogg page-splitting is not currently supported.");
                pageLength += segmentCount + Payload.Length;
            }

            var buffer = new DataBufferStream(pageLength, true);
            buffer.WriteBytes(Encoding.UTF8.GetBytes("OggS"));
            buffer.Write8(0);
            buffer.Write8(headerType);
            buffer.Write64(AbsoluteGranulePosition);
            buffer.Write32(this.StreamSerialNumber);
            buffer.Write32(this.SequenceNumber);
            // The checksum field is written as zero first, because the CRC is computed over the
            // whole page with that field zeroed and then patched in.
            var crcPosition = buffer.Position;
            buffer.Write32(0);
            buffer.Write8(segmentCount);
            if (Payload != null)
            {
                var payloadLength = Payload.Length;
                for (var i = 0; i < segmentCount; i++)
                {
                    var thisSegmentLength = MathAssistant.Min(MaxSegmentLength, payloadLength);
                    buffer.Write8(thisSegmentLength);
                    payloadLength -= thisSegmentLength;
                }
                buffer.WriteBytes(Payload);
            }

            //NOTE CRC is calculated without modifying buffer.Position
            buffer.Position = crcPosition;
            buffer.Write32(CalculateChecksum(buffer.Buffer.Data, buffer.Buffer.Index, buffer.Buffer.Length));

            return buffer.Buffer.ToArray();
        }

        private static int CalculateChecksum(byte[] data, int offset, int length)
        {
            int crc = 0;
            for (int crcLength = offset + length; offset < crcLength; offset++)
                crc = (crc << 8) ^ CrcLookup[((int)((uint)crc >> 24) & 0xff) ^ (data[offset] & 0xFF)];
            return crc;
        }

        static Page()
        {
            CrcLookup = new int[256];
            for (var i = 0; i < CrcLookup.Length; i++)
            {
                // Shifting a set top bit out of an int would overflow, so the table is built
                // unchecked.
                unchecked
                {
                    int r = i << 24;

                    for (var j = 0; j < 8; j++)
                        if ((r & 0x80000000L) != 0)
                            r = (r << 1) ^ 0x04c11db7 /*0x104C11DB7*/;
                        else
                            r <<= 1;
                    CrcLookup[i] = (int)(r & 0xffffffffL);
                }
            }
        }
    }
}
