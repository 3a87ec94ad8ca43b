using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Represents a receiver report control frame.
    /// </summary>
    [ComVisible(true)]
    public class RRControlFrame : ReportControlFrame
    {
        #region Properties

        /// <summary>
        /// Gets the registered payload type.
        /// </summary>
        public static int RegisteredPayloadType
        {
            // Payload type 201 marks a receiver report in the control protocol.
            get { return 201; }
        }

        #endregion

        #region Constructors

        /// <summary>
        /// Creates a new <c>RRControlFrame</c> instance.
        /// </summary>
        public RRControlFrame()
            : this(DataBuffer.Allocate(MediaControlFrame.FixedHeaderLength + ReportControlFrame.FixedPayloadHeaderLength))
        {
        }

        /// <summary>
        /// Creates a new <c>RRControlFrame</c> instance from the provided <c>DataBuffer</c>.
        /// </summary>
        /// <param name="buffer">The buffer containing the report frame information.</param>
        public RRControlFrame(DataBuffer buffer)
            : base(RegisteredPayloadType, MediaControlFrame.FixedHeaderLength + ReportControlFrame.FixedPayloadHeaderLength, buffer)
        {
        }

        /// <summary>
        /// Creates a new <c>RRControlFrame</c> instance from the provided <c>ReportBlock</c> instance.
        /// </summary>
        /// <param name="reportBlock">The report block to encode.</param>
        public RRControlFrame(ReportBlock reportBlock)
            : base(RegisteredPayloadType, reportBlock)
        {
        }

        /// <summary>
        /// Creates a new <c>RRControlFrame</c> instance from the provided <c>ReportBlock</c> instances.
        /// </summary>
        /// <param name="reportBlocks">The report blocks to encode.</param>
        public RRControlFrame(ReportBlock[] reportBlocks)
            : base(RegisteredPayloadType, reportBlocks)
        {
        }

        /// <summary>
        /// Creates a new <c>RRControlFrame</c> instance from the provided <c>ReportBlock</c> instance.
        /// </summary>
        /// <param name="synchronizationSource">The synchronization source.</param>
        /// <param name="reportBlock">The report block to encode.</param>
        public RRControlFrame(long synchronizationSource, ReportBlock reportBlock)
            : this(reportBlock)
        {
            // Written after the blocks are built, since the chained constructor allocates the
            // buffer holding the SSRC.
            SynchronizationSource = synchronizationSource;
        }

        /// <summary>
        /// Creates a new <c>RRControlFrame</c> instance from the provided <c>ReportBlock</c> instances.
        /// </summary>
        /// <param name="synchronizationSource">The synchronization source.</param>
        /// <param name="reportBlocks">The report blocks to encode.</param>
        public RRControlFrame(long synchronizationSource, ReportBlock[] reportBlocks)
            : this(reportBlocks)
        {
            SynchronizationSource = synchronizationSource;
        }

        #endregion
    }
}
