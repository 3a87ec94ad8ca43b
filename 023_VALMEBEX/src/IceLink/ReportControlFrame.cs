using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Represents a control frame with reception reports.
    /// </summary>
    [ComVisible(true)]
    public abstract class ReportControlFrame : MediaControlFrame
    {
        #region Constants

        /// <summary>
        /// Gets the length of the non-dynamic portion of the payload.
        /// </summary>
        public static new int FixedPayloadHeaderLength
        {
            // The payload header is the 4-byte synchronization source that follows the common
            // header, so the sender's SSRC is read at this offset.
            get { return 4; }
        }

        #endregion

        #region Fields

        /// <summary>
        /// Null means no blocks; the getter hands back an empty array instead, so callers never see
        /// null.
        /// </summary>
        private ReportBlock[] _ReportBlocks;

        #endregion

        #region Properties

        /// <summary>
        /// Gets or sets the reception report count.
        /// </summary>
        public int ReceptionReportCount
        {
            // The count lives in the low 5 bits of the first header byte, so it can only hold 0 to
            // 31 blocks.
            get { return Byte1Last5Bits; }
            private set { Byte1Last5Bits = value; }
        }

        /// <summary>
        /// Gets or sets the synchronization source.
        /// </summary>
        public long SynchronizationSource
        {
            get { return DataBuffer.Read32(ReportControlFrame.FixedPayloadHeaderLength); }
            set { DataBuffer.Write32(value, ReportControlFrame.FixedPayloadHeaderLength); }
        }

        /// <summary>
        /// Gets the first report block in the report list.
        /// </summary>
        public ReportBlock ReportBlock
        {
            // Returns null when there are no blocks; assigning null clears the list and sets the
            // count to zero.
            get { return Utility.FirstOrDefault<ReportBlock>(ReportBlocks); }
            set { ReportBlocks = (value == null) ? null : new ReportBlock[] { value }; }
        }

        /// <summary>
        /// Gets or sets the report blocks.
        /// </summary>
        public ReportBlock[] ReportBlocks
        {
            // The stored array itself is returned, so writing into its elements changes this
            // frame's blocks.
            get { return _ReportBlocks ?? new ReportBlock[0]; }
            set
            {
                if (value == null)
                {
                    value = new ReportBlock[0];
                }

                // The header count is updated before the field is stored, so the two always agree
                // after a set.
                ReceptionReportCount = value.Length;
                _ReportBlocks = value;
            }
        }

        #endregion

        #region Constructors

        /// <summary>
        /// Creates a new <c>ReportControlFrame</c> instance from the provided <c>DataBuffer</c>.
        /// </summary>
        /// <param name="payloadType">The payload type.</param>
        /// <param name="reportBlockOffset">The report block offset.</param>
        /// <param name="buffer">The buffer containing the report frame information.</param>
        public ReportControlFrame(int payloadType, int reportBlockOffset, DataBuffer buffer)
            : base(buffer)
        {
            PayloadType = payloadType;

            // Both the common header and the SSRC must be present before any field, including the
            // count bits, can be read.
            if (buffer.Length < MediaControlFrame.FixedHeaderLength + ReportControlFrame.FixedPayloadHeaderLength)
            {
                throw new Exception("DataBuffer must be at least " + (MediaControlFrame.FixedHeaderLength + ReportControlFrame.FixedPayloadHeaderLength) + " bytes");
            }

            // Reads the 5-bit count from byte 0 starting at bit 3, the same bits
            // ReceptionReportCount maps to.
            int receptionReportCount = DataBuffer.Read5(0, 3);

            // Each declared block needs FixedPayloadLength bytes after the offset; for example,
            // offset 8 with 2 blocks of 24 bytes needs at least 56 bytes.
            if (reportBlockOffset < 0 || buffer.Length < reportBlockOffset + (receptionReportCount * ReportBlock.FixedPayloadLength))
            {
                throw new Exception("DataBuffer must be at least " + (reportBlockOffset + (receptionReportCount * ReportBlock.FixedPayloadLength)) + " bytes to hold " + receptionReportCount + " report blocks");
            }

            ReceptionReportCount = receptionReportCount;
            // Assigning through the property also rewrites the count, so the line above has no
            // effect of its own.
            ReportBlocks = new ReportBlock[receptionReportCount];

            int offset = reportBlockOffset;
            for (int i = 0; i < receptionReportCount; i++)
            {
                // Each block wraps a subset of the shared buffer, so editing a block edits this
                // frame's bytes.
                ReportBlocks[i] = new ReportBlock(buffer.Subset(offset, ReportBlock.FixedPayloadLength));
                offset += ReportBlock.FixedPayloadLength;
            }

            // The payload length covers everything after the common header up to the end of the
            // last block, with any trailing bytes of the buffer ignored.
            PayloadLengthWithPadding = offset - MediaControlFrame.FixedHeaderLength;
        }

        /// <summary>
        /// Creates a new <c>ReportControlFrame</c> instance from the provided <c>ReportBlock</c> instance.
        /// </summary>
        /// <param name="payloadType">The payload type.</param>
        /// <param name="reportBlock">The report block to encode.</param>
        public ReportControlFrame(int payloadType, ReportBlock reportBlock)
            : this(payloadType, (reportBlock == null) ? new ReportBlock[0] : new ReportBlock[] { reportBlock })
        {
        }

        /// <summary>
        /// Creates a new <c>ReportControlFrame</c> instance from the provided <c>ReportBlock</c> instances.
        /// </summary>
        /// <param name="payloadType">The payload type.</param>
        /// <param name="reportBlocks">The report blocks to encode.</param>
        public ReportControlFrame(int payloadType, ReportBlock[] reportBlocks)
            : this(payloadType, reportBlocks, MediaControlFrame.FixedHeaderLength + ReportControlFrame.FixedPayloadHeaderLength)
        {
        }

        /// <summary>
        /// Creates a new <c>ReportControlFrame</c> instance from the provided <c>ReportBlock</c> instance.
        /// </summary>
        /// <param name="payloadType">The payload type.</param>
        /// <param name="reportBlock">The report block to encode.</param>
        /// <param name="reportBlockOffset">The report block offset.</param>
        public ReportControlFrame(int payloadType, ReportBlock reportBlock, int reportBlockOffset)
            : this(payloadType, (reportBlock == null) ? new ReportBlock[0] : new ReportBlock[] { reportBlock }, reportBlockOffset)
        {
        }

        /// <summary>
        /// Creates a new <c>ReportControlFrame</c> instance from the provided <c>ReportBlock</c> instances.
        /// </summary>
        /// <param name="payloadType">The payload type.</param>
        /// <param name="reportBlocks">The report blocks to encode.</param>
        /// <param name="reportBlockOffset">The report block offset.</param>
        public ReportControlFrame(int payloadType, ReportBlock[] reportBlocks, int reportBlockOffset)
            : base(DataBuffer.Allocate(reportBlockOffset + (reportBlocks.Length * ReportBlock.FixedPayloadLength)))
        {
            PayloadType = payloadType;
            // The new array is empty here; it is stored by reference, so the loop below fills the
            // frame's own list.
            ReportBlocks = new ReportBlock[reportBlocks.Length];
            ReceptionReportCount = reportBlocks.Length;
            int offset = reportBlockOffset;
            int reportBlockLen;
            for (int i = 0; i < reportBlocks.Length; i++)
            {
                // Each block's size is taken from its own buffer, so blocks longer than
                // FixedPayloadLength still fit only if the allocation above matched; the
                // allocation assumes the fixed length.
                reportBlockLen = reportBlocks[i].DataBuffer.Length;
                ReportBlocks[i] = new ReportBlock(DataBuffer.Subset(offset, reportBlockLen));
                // Copies the caller's bytes into the frame buffer, so later changes to the given
                // blocks do not reach this frame.
                ReportBlocks[i].DataBuffer.Write(reportBlocks[i].DataBuffer, 0);
                offset += reportBlockLen;
            }
            PayloadLengthWithPadding = offset - MediaControlFrame.FixedHeaderLength;
        }

        /// <summary>
        /// Creates a new <c>ReportControlFrame</c> instance from the provided <c>ReportBlock</c> instance.
        /// </summary>
        /// <param name="payloadType">The payload type.</param>
        /// <param name="synchronizationSource">The synchronization source.</param>
        /// <param name="reportBlock">The report block to encode.</param>
        public ReportControlFrame(int payloadType, long synchronizationSource, ReportBlock reportBlock)
            : this(payloadType, reportBlock)
        {
            // Set after the base constructor because the SSRC is written into the buffer that the
            // chained constructor allocates.
            SynchronizationSource = synchronizationSource;
        }

        /// <summary>
        /// Creates a new <c>ReportControlFrame</c> instance from the provided <c>ReportBlock</c> instances.
        /// </summary>
        /// <param name="payloadType">The payload type.</param>
        /// <param name="synchronizationSource">The synchronization source.</param>
        /// <param name="reportBlocks">The report blocks to encode.</param>
        public ReportControlFrame(int payloadType, long synchronizationSource, ReportBlock[] reportBlocks)
            : this(payloadType, reportBlocks)
        {
            SynchronizationSource = synchronizationSource;
        }

        /// <summary>
        /// Creates a new <c>ReportControlFrame</c> instance from the provided <c>ReportBlock</c> instance.
        /// </summary>
        /// <param name="payloadType">The payload type.</param>
        /// <param name="synchronizationSource">The synchronization source.</param>
        /// <param name="reportBlock">The report block to encode.</param>
        /// <param name="reportBlockOffset">The report block offset.</param>
        public ReportControlFrame(int payloadType, long synchronizationSource, ReportBlock reportBlock, int reportBlockOffset)
            : this(payloadType, reportBlock, reportBlockOffset)
        {
            SynchronizationSource = synchronizationSource;
        }

        /// <summary>
        /// Creates a new <c>ReportControlFrame</c> instance from the provided <c>ReportBlock</c> instances.
        /// </summary>
        /// <param name="payloadType">The payload type.</param>
        /// <param name="synchronizationSource">The synchronization source.</param>
        /// <param name="reportBlocks">The report blocks to encode.</param>
        /// <param name="reportBlockOffset">The report block offset.</param>
        public ReportControlFrame(int payloadType, long synchronizationSource, ReportBlock[] reportBlocks, int reportBlockOffset)
            : this(payloadType, reportBlocks, reportBlockOffset)
        {
            SynchronizationSource = synchronizationSource;
        }

        #endregion

        #region Functions

        /// <summary>
        /// Gets a report block instance by synchronization source.
        /// </summary>
        /// <param name="synchronizationSource">The synchronization source.</param>
        /// <returns>The requested report block.</returns>
        public ReportBlock GetReportBlock(long synchronizationSource)
        {
            // Returns the first match, so with duplicate SSRCs later blocks are never found;
            // returns null when none match.
            foreach (var reportBlock in ReportBlocks)
            {
                if (reportBlock.SynchronizationSource == synchronizationSource)
                {
                    return reportBlock;
                }
            }
            return null;
        }

        #endregion
    }
}
